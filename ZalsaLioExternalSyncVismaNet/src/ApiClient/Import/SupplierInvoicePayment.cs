/*
 * Binds a supplier payment with one line for each invoice it pays.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// Supplier payment (v1/supplierPayment) and the invoices it pays.
    /// </summary>
    public class SupplierInvoicePayment : IHasMetadata
    {
        public string type { get; set; }
        public SupplierInvoicePaymentLine[] PaymentLines { get; set; }
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }

    public class SupplierInvoicePaymentLine
    {
        public string invoiceRefNbr { get; set; }
        public decimal amountPaid { get; set; }
        /// <summary>
        /// Non-nullable, so a line without a date reads as DateTime.MinValue.
        /// </summary>
        public DateTime date { get; set; }
        public string batchNumber { get; set; }
    }
}
