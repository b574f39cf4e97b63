/*
 * Adapts one Business Central customer record to the imported-customer shape the service expects.
 * Every value is read from the record or the config each time it is accessed. Boolean flags become
 * 1 or 0, and fields the record does not supply are always null.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Customers
{
    internal class ImportCustomersModel : IImportedCustomerModel
    {
        private readonly ImportCustomersConfig _config;
        private readonly Customer _customer;

        public ImportCustomersModel(ImportCustomersConfig config, Customer customer)
        {
            _config = config;
            _customer = customer;
        }

        /// <summary>
        /// CompanyId is read on each access, so a config without a Company throws
        /// NullReferenceException here.
        /// </summary>
        public int? Company => _config.CompanyId;
        public string No => _customer.No;
        public string? CorporateNo => _customer.CorporateNo;
        /// <summary>
        /// Assigner carries the customer's InvoiceName, while InvoiceName itself is always null.
        /// </summary>
        public string? Assigner => _customer.InvoiceName;
        public string? InvoiceName => null;
        public string? InvoiceAddress1 => _customer.InvoiceAddress1;
        public string? InvoiceAddress2 => _customer.InvoiceAddress2;
        public string? InvoicePostcode => _customer.InvoicePostcode;
        public string? InvoiceCity => _customer.InvoiceCity;
        public string? InvoicePhone => _customer.InvoicePhone;
        public string? PriceList => _customer.PriceList;
        public string? InvoiceMobile => _customer.InvoiceMobile;
        public string? InvoiceFax => null;
        public string? InvoiceEmail => _customer.InvoiceEmail;
        public string? Comment => null;
        /// <summary>
        /// True maps to 1 and false to 0, so this value is never null even though the type allows
        /// it. The same holds for Inactive, PrivateCustomerFlag and ManualExport.
        /// </summary>
        public int? BuildService => _customer.BuildService ? 1 : 0;
        public string? DiscountAgreement => null;
        /// <summary>
        /// NoDelete is null here, whereas the payment model sends 0.
        /// </summary>
        public int? NoDelete => null;
        public string? PaymentTerm => _customer.PaymentTerm;
        public string? VatNo => _customer.VatNo;
        public int? EinvoiceEnabled => null;
        public int? Inactive => _customer.Inactive ? 1 : 0;
        public Guid? GuidId => _customer.Guid;
        public string? ElectronicReference => null;
        public int? Project0 => null;
        public int? Project1 => null;
        public int? Project2 => null;
        public string? CustomerCategory => null;
        public int? PrintOptionInvoice => null;
        public string? CustomerNotes => null;
        public string? BookkeepingTemplate => null;
        public int? PrivateCustomerFlag => _customer.PrivateCustomer ? 1 : 0;
        public string? EdiGlnNumber => null;
        public int? ManualExport => _customer.ManualExport ? 1 : 0;
        /// <summary>
        /// AdministrationFee and the two tax-reduction values are passed through unchanged,
        /// including when they are null.
        /// </summary>
        public decimal? AdministrationFee => _customer.AdministrationFee;
        public string? TaxReductionDescriptionOrProperty => _customer.TaxReductionDescriptionOrProperty;
        public string? TaxReductionHousingCooperativeIdentityNumber => _customer.TaxReductionHousingCooperativeIdentityNumber;
    }
}
