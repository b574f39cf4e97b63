/*
 * Presents one fetched supplier in the imported-supplier shape, reading fields on each access from
 * the supplier's main contact, main address and credit terms. Giro numbers come from the mapped
 * payment methods and the company from the config; fields with no source are null.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplier;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Suppliers;

public class ImportSuppliersModel : IImportedSupplierModel
{
    private readonly ImportSuppliersConfig _config;
    private readonly ApiClient.Import.Supplier _supplier;
    private readonly PaymentMethods _mappedPaymentMethods;

    public ImportSuppliersModel(ImportSuppliersConfig config, ApiClient.Import.Supplier supplier, PaymentMethods mappedPaymentMethods)
    {
        _config = config;
        _supplier = supplier;
        _mappedPaymentMethods = mappedPaymentMethods;
    }

    public int? Company => _config.CompanyId;
    public string? OrganizationNumber => _supplier.OrganizationNumber;
    /// <summary>
    /// Bankgiro and Postgiro numbers come from the PaymentMethods object that ImportSuppliers
    /// builds from the configured map, not from the supplier record directly.
    /// </summary>
    public string? BankGiro => _mappedPaymentMethods.BankgiroNumber;
    public string? PostGiro => _mappedPaymentMethods.PostgiroNumber;
    public string? Telephone => _supplier.MainContact.Phone1;
    public string? Telephone2 => _supplier.MainContact.Phone2;
    public string? Number => _supplier.Number;
    public string? Name => _supplier.Name;
    public string? OurCustomerNumber => null;
    public string? MailingAddress => _supplier.MainAddress.AddressLine1;
    public string? MailingAddress2 => _supplier.MainAddress.AddressLine2;
    public string? ZipCode => _supplier.MainAddress.PostalCode;
    public string? City => _supplier.MainAddress.City;
    /// <summary>
    /// Credit terms supply both the payment terms code, from Id, and its text, from description.
    /// </summary>
    public string? CodeOfTermsPayment => _supplier.CreditTerms.Id;
    public int? OcrSupplier => null;
    public string? Document => null;
    public string? Web => _supplier.MainContact.Web;
    public string? Email => _supplier.MainContact.Email;
    public string? DefaultAccountingAccount => null;
    public string? TermsOfPayment => _supplier.CreditTerms.description;
    /// <summary>
    /// Only a Status of exactly "Inactive" marks the supplier inactive; any other value, including
    /// null, counts as active.
    /// </summary>
    public bool Inactive => _supplier.Status == "Inactive";
    public Guid? GuidId => null;
}
