/*
 * Adapts one customer record from the external API, together with the sync configuration, to the
 * IImportedCustomerModel shape that the customer import service consumes. The constructor only
 * stores both objects, so each property reads through to them on every access. Target fields the
 * response does not feed are fixed nulls, and BuildService is a constant 0.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using System;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Customers
{
    public class ImportCustomerModel : IImportedCustomerModel
    {
        private readonly CustomerResponse _customer;
        private readonly ImportCustomersConfig _config;

        public ImportCustomerModel(CustomerResponse customer, ImportCustomersConfig config)
        {
            _customer = customer;
            _config = config;
        }

        /// <summary>
        /// Company comes from the config rather than from the customer record, so every customer
        /// built with the same config reports the same company. When the sync config has no
        /// company, this is int.MinValue.
        /// </summary>
        public int? Company => _config.CompanyId;

        public string No => _customer.Id;

        public string CorporateNo => _customer.OrganisationNumber;

        /// <summary>
        /// Assigner takes the customer's Name, and InvoiceName below takes YourReference, so the
        /// target names do not match the source fields.
        /// </summary>
        public string Assigner => _customer.Name;

        public string InvoiceName => _customer.YourReference;

        /// <summary>
        /// The box field fills the first invoice address line and the street field fills the
        /// second.
        /// </summary>
        public string InvoiceAddress1 => _customer.Box;

        public string InvoiceAddress2 => _customer.Street;

        public string InvoicePostcode => _customer.Zip;

        public string InvoiceCity => _customer.City;

        public string InvoicePhone => _customer.Phone;

        public string PriceList => _customer.Pricelist.ToString();

        public string InvoiceMobile => _customer.Mobile;

        public string InvoiceFax => _customer.Fax;

        public string InvoiceEmail => _customer.Email;

        public string Comment => _customer.Comment;

        public int? BuildService => 0;

        public string DiscountAgreement => null;

        public int? NoDelete => null;

        public string PaymentTerm => _customer.PaymentTerms;

        public string VatNo => _customer.VatNumber;

        public int? EinvoiceEnabled => null;

        /// <summary>
        /// A closed customer gives 1 and an open one gives 0, so this flag is never null.
        /// </summary>
        public int? Inactive => _customer.Closed ? 1 : 0;

        public Guid? GuidId => null;

        public string ElectronicReference => null;

        public int? Project0 => null;

        public int? Project1 => null;

        public int? Project2 => null;

        public string CustomerCategory => null;

        public int? PrintOptionInvoice => null;

        public string CustomerNotes => null;

        public string BookkeepingTemplate => null;

        public int? PrivateCustomerFlag => null;

        public string EdiGlnNumber => _customer.Gln;

        public int? ManualExport => null;

        public decimal? AdministrationFee => null;

        public string TaxReductionDescriptionOrProperty => null;

        public string TaxReductionHousingCooperativeIdentityNumber => null;
    }
}
