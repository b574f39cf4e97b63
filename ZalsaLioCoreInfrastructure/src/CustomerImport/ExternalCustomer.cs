/*
 * Carries one customer record from an external source into ICustomerImporter.Import, as settable
 * strings plus an Inactive flag.
 */
namespace ZalsaLio.Core.Infrastructure.CustomerImport
{
    public class ExternalCustomer
    {
        public string No { get; set; }

        public string CorporateNo { get; set; }

        public string Name { get; set; }

        public string InvoiceName { get; set; }

        public string InvoiceAddress1 { get; set; }

        public string InvoiceAddress2 { get; set; }

        public string InvoicePostcode { get; set; }

        public string InvoiceCity { get; set; }
        public string InvoicePhone { get; set; }
        public string InvoiceMobile { get; set; }
        public string InvoiceFax { get; set; }
        public string InvoiceEmail { get; set; }

        public string PriceList { get; set; }

        public string PaymentCondition { get; set; }
        public string VatNo { get; set; }
        public string CustomerCategory { get; set; }

        /// <summary>
        /// Inactive is a plain bool, so a record that never sets it reads as false, that is,
        /// active; the imported customer input keeps Inactive as a nullable int instead.
        /// </summary>
        public bool Inactive { get; set; }
    }
}
