/*
 * Presents one supplier from the API as an imported supplier for the company named in the import
 * config. Each property reads a field of the supplier on demand, and the fields this mapping does
 * not fill return null.
 */
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.BL.Import.Suppliers;

public class ImportSupplierModel : IImportedSupplierModel
{
    private readonly SupplierResponse _supplier;
    private readonly ImportSuppliersConfig _config;

    public ImportSupplierModel(SupplierResponse supplier, ImportSuppliersConfig config)
    {
        _supplier = supplier;
        _config = config;
    }
        
    /// <summary>
    /// The config gives int.MinValue here when the sync config has no company.
    /// </summary>
    public int? Company => _config.CompanyId;
    public string OrganizationNumber => _supplier.OrganisationId;
    public string BankGiro => _supplier.Bg;
    public string PostGiro => _supplier.Pg;
    public string Telephone => _supplier.Phone;
    public string Telephone2 => null;
    /// <summary>
    /// Number is the supplier's Id from the API.
    /// </summary>
    public string Number => _supplier.Id;
    public string Name => _supplier.Name;
    public string OurCustomerNumber => null;
    public DateTime? Created => null;
    public DateTime? Modified => null;
    /// <summary>
    /// MailingAddress and MailingAddress2 take the supplier's first and second address lines.
    /// </summary>
    public string MailingAddress => _supplier.Address1;
    public string ZipCode => _supplier.Zipcode;
    public string City => _supplier.City;
    public string CodeOfTermsPayment => null;
    public int? OcrSupplier => null;
    public string Document => null;
    public string MailingAddress2 => _supplier.Address2;
    public string Web => _supplier.Web;
    public string Email => _supplier.Email;
    public string DefaultAccountingAccount => _supplier.CostAccount;
    public string TermsOfPayment => _supplier.PaymentTerms;
    /// <summary>
    /// Inactive mirrors the supplier's Closed flag.
    /// </summary>
    public bool Inactive => _supplier.Closed;
    public Guid? GuidId => null;
}
