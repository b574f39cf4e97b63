/*
 * Adapts one customer fetched from Visma eEkonomi to the importer's customer contract. Values are
 * read from the wrapped customer on every access. Fields with no Visma counterpart return null,
 * and yes/no fields become 1 or 0.
 */
using System;
using ZalsaLio.Core.Services.ImportedCustomer;
using Customer = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Customer;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Customers
{
    public class ImportCustomerModel : IImportedCustomerModel
    {
        private readonly ImportCustomersConfig _config;

        private readonly Customer _customer;

        public ImportCustomerModel(Customer customer, ImportCustomersConfig config)
        {
            _customer = customer;
            _config = config;
        }

        public int? Company => _config.CompanyId;

        public string No => _customer.CustomerNumber;
        public string CorporateNo => _customer.CorporateIdentityNumber;

        /// <summary>
        /// The customer's name fills Assigner, while the contact person's name becomes the invoice
        /// name.
        /// </summary>
        public string Assigner => _customer.Name;
        public string InvoiceName => _customer.ContactPersonName;

        public string InvoiceAddress1 => _customer.InvoiceAddress1;
        public string InvoiceAddress2 => _customer.InvoiceAddress2;

        public string InvoicePostcode => _customer.InvoicePostalCode;
        public string InvoiceCity => _customer.InvoiceCity;

        public string InvoicePhone => _customer.Telephone;
        /// <summary>
        /// Every imported customer is put on price list "1".
        /// </summary>
        public string PriceList => "1";

        public string InvoiceMobile => _customer.MobilePhone;

        public string InvoiceFax => null;
        public string InvoiceEmail => _customer.EmailAddress;
        public string Comment => null;

        /// <summary>
        /// Only an explicit true gives 1; false and null both give 0. The private-person flag below
        /// follows the same rule.
        /// </summary>
        public int? BuildService => _customer.ReverseChargeOnConstructionServices == true ? 1 : 0;

        public string DiscountAgreement => null;
        public int? NoDelete => null;

        /// <summary>
        /// Null when the customer has no terms of payment; otherwise the number of days as text, so
        /// 30 becomes "30".
        /// </summary>
        public string PaymentTerm => _customer.TermsOfPayment?.NumberOfDays.ToString();

        public string VatNo => _customer.VatNumber;
        
        public int? EinvoiceEnabled => null;

        /// <summary>
        /// Inverts the active flag and reads a missing value as active: true or null give 0, false
        /// gives 1.
        /// </summary>
        public int? Inactive => _customer.IsActive ?? true ? 0 : 1;

        public string ElectronicReference => _customer.ElectronicReference;
        
        public int? Project0 => null;
        public int? Project1 => null;
        public int? Project2 => null;

        public string CustomerCategory => null;
        public int? PrintOptionInvoice => null;
        public string CustomerNotes => _customer.Note;
        /// <summary>
        /// Throws when the customer id is null or not a GUID.
        /// </summary>
        public Guid? GuidId => Guid.Parse(_customer.Id);

        public string BookkeepingTemplate => null;

        public int? PrivateCustomerFlag => _customer.IsPrivatePerson == true ? 1 : 0;

        public string EdiGlnNumber => _customer.EdiGlnNumber;

        public int? ManualExport => null;
        public decimal? AdministrationFee => null;

        public string TaxReductionDescriptionOrProperty => _customer.PropertyReference;

        public string TaxReductionHousingCooperativeIdentityNumber => null;
    }
}
