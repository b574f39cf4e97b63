/*
 * Binds one supplier invoice read from the API, with its supplier, tax lines, invoice lines and
 * the paging metadata that comes with each record.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// Supplier invoice (v1/supplierinvoice), with the fields the import and the export read.
    /// </summary>
    public class SupplierInvoice : IHasMetadata
    {
        public string DocumentType { get; set; }
        public string referenceNumber { get; set; }
        public string status { get; set; }
        /// <summary>
        /// Plain bool, so a missing Hold key reads as false.
        /// </summary>
        public bool Hold { get; set; }
        /// <summary>
        /// Maps the JSON key origInvoiceDate onto this longer property name; the other properties
        /// bind by their own names.
        /// </summary>
        [JsonProperty("origInvoiceDate")]
        public DateTime? OriginalInvoiceDate { get; set; }
        public DateTime? payDate { get; set; }
        public string supplierReference { get; set; }
        public Supplier Supplier { get; set; }
        public string currencyId { get; set; }
        /// <summary>
        /// Non-nullable, so an invoice without an exchange rate reads as 0.
        /// </summary>
        public decimal ExchangeRate { get; set; }
        public decimal DetailTotal { get; set; }
        public decimal DetailTotalInCurrency { get; set; }
        public TaxDetail[] TaxDetailLines { get; set; }
        public SupplierInvoiceLine[] InvoiceLines { get; set; }
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}
