/*
 * One customer to import. It covers invoice contact details, price list, payment terms, VAT and
 * electronic invoicing, project references and tax reduction fields.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedCustomer
{
    public interface IImportedCustomerDto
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
        string PaymentCondition { get; }
        string VatNo { get; }
        /// <summary>
        /// EinvoiceEnabled, Inactive, PrivateCustomerFlag and ManualExport are nullable ints rather
        /// than bools, so null, zero and other values stay distinct.
        /// </summary>
        int? EinvoiceEnabled { get; }
        int? Inactive { get; }
        Guid? GuidId { get; }
        string ElectronicReference { get; }
        /// <summary>
        /// Project0 to Project2 also appear on the EDI order and imported invoice inputs.
        /// </summary>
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
        /// <summary>
        /// AdministrationFee is the only decimal here and may be null.
        /// </summary>
        decimal? AdministrationFee { get; }
        string TaxReductionDescriptionOrProperty { get; }
        string TaxReductionHousingCooperativeIdentityNumber { get; }
    }
}
