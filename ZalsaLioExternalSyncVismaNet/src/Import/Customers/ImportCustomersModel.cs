/*
 * Adapts one remote customer record to the local imported-customer shape for a given company. Most
 * fields copy straight through, and fixed defaults fill the fields the remote record lacks. Two
 * flags come from named attributes read as booleans.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Customers;

using System;
using System.Linq;

using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;


public class ImportCustomersModel : IImportedCustomerModel
{
    private readonly ImportCustomersConfig _config;
    private readonly Customer _customer;

    public ImportCustomersModel(ImportCustomersConfig config, Customer customer)
    {
        _config = config;
        _customer = customer;
    }

    /// <summary>
    /// A missing attribute list or attribute gives false; otherwise the result is true only for
    /// "true" in any letter case or for "1", so "TRUE" is true while "yes" and "0" are false.
    /// </summary>
    private bool GetBoolAttributeValue(string attributeName)
    {
        var attrib = _customer.Attributes?.FirstOrDefault(a => a.id == attributeName);
        if (attrib == null)
        {
            return false;
        }
        return attrib.value.ToLower() == "true" || attrib.value == "1";
    }

    public int? Company => _config.CompanyId;

    /// <summary>
    /// Trimmed, so a number with surrounding spaces is stored without them.
    /// </summary>
    public string No => _customer.Number.Trim();

    public string CorporateNo => _customer.CorporateId;

    public string Assigner => _customer.Name;

    public string InvoiceName => _customer.MainContact.Name;

    public string InvoiceAddress1 => _customer.MainAddress.AddressLine1;

    public string InvoiceAddress2 => _customer.MainAddress.AddressLine2;

    public string InvoicePostcode => _customer.MainAddress.PostalCode;

    public string InvoiceCity => _customer.MainAddress.City;

    public string InvoicePhone => _customer.InvoiceContact.Phone1;

    /// <summary>
    /// Customers without a price class get a fixed fallback price list identifier.
    /// </summary>
    public string PriceList => _customer.PriceClass != null
        ? _customer.PriceClass.Id
        : "VISMADEFAULTPRICELIST";

    public string InvoiceMobile => _customer.InvoiceContact.Phone2;

    public string InvoiceFax => _customer.InvoiceContact.Fax;

    public string InvoiceEmail => _customer.InvoiceContact.Email;

    public string Comment => null;

    /// <summary>
    /// Always 1 or 0, never null, so a missing attribute is stored as 0.
    /// </summary>
    public int? BuildService => GetBoolAttributeValue("OMVBYGGMOM") ? 1 : 0;

    public string DiscountAgreement => null;

    public int? NoDelete => null;

    /// <summary>
    /// Missing credit terms give an empty string rather than null.
    /// </summary>
    public string PaymentTerm => _customer.CreditTerms != null
        ? _customer.CreditTerms.Id
        : string.Empty;

    public string VatNo => _customer.VatRegistrationId;

    public int? EinvoiceEnabled => null;

    /// <summary>
    /// ImportCustomers builds this model only for Active customers, so along that path this is
    /// always 0.
    /// </summary>
    public int? Inactive => _customer.Status == "Inactive" ? 1 : 0;

    public Guid? GuidId => null;

    // EDI
    public string ElectronicReference => _customer.ElectronicReference;

    public int? Project0 => null;

    public int? Project1 => null;

    public int? Project2 => null;

    public string CustomerCategory => _customer.CustomerClass.Id;

    public int? PrintOptionInvoice => null;

    public string CustomerNotes => null;

    public string BookkeepingTemplate => null;

    public int? PrivateCustomerFlag => null;

    public string EdiGlnNumber => null;

    public int? ManualExport => GetBoolAttributeValue("MANUELLFAK") ? 1 : 0;

    public decimal? AdministrationFee => null;

    public string TaxReductionDescriptionOrProperty => null;

    public string TaxReductionHousingCooperativeIdentityNumber => null;
}
