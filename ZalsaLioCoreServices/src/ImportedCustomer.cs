/*
 * Declares customer import: a wide model of invoice contact, pricing, tax-reduction and export
 * fields, a company-and-number key for Guid lookup, and the service. Every value-typed field in
 * the model is nullable, which covers the ints, the Guid and the administration fee. Import and
 * DisableCustomer return a bool, and DeleteAll takes a company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedCustomer;

public interface ICustomerGuidIdModel
{
    /// <summary>
    /// The key's company id is required, while the import model's Company is nullable.
    /// </summary>
    int CompanyId { get; }
    string CustomerNumber { get; }
}

public interface IImportedCustomerModel
{
    int? Company { get; }
    string No { get; }
    string CorporateNo { get; }
    string Assigner { get; }
    string InvoiceName { get; }
    string InvoiceAddress1 { get; }
    string InvoiceAddress2 { get; }
    string InvoicePostcode { get; }
    string InvoiceCity { get; }
    string InvoicePhone { get; }
    string PriceList { get; }
    string InvoiceMobile { get; }
    string InvoiceFax { get; }
    string InvoiceEmail { get; }
    string Comment { get; }
    int? BuildService { get; }
    string DiscountAgreement { get; }
    int? NoDelete { get; }
    string PaymentTerm { get; }
    string VatNo { get; }
    int? EinvoiceEnabled { get; }
    int? Inactive { get; }
    Guid? GuidId { get; }
    string ElectronicReference { get; }
    int? Project0 { get; }
    int? Project1 { get; }
    int? Project2 { get; }
    string CustomerCategory { get; }
    int? PrintOptionInvoice { get; }
    string CustomerNotes { get; }
    string BookkeepingTemplate { get; }
    int? PrivateCustomerFlag { get; }
    string EdiGlnNumber { get; }
    int? ManualExport { get; }
    decimal? AdministrationFee { get; }
    string TaxReductionDescriptionOrProperty { get; }
    string TaxReductionHousingCooperativeIdentityNumber { get; }
}

public interface IImportedCustomerService
{
    void DeleteAll(int companyId);
    Guid? GetGuidId(ICustomerGuidIdModel model);
    /// <summary>
    /// Takes the customer number and a nullable company id directly rather than a model.
    /// </summary>
    bool DisableCustomer(string customerNo, int? companyId);
    bool Import(IImportedCustomerModel model);
}
