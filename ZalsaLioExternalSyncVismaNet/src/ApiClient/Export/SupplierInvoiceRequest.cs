/*
 * Models the body of a supplier invoice sent to the Visma.net API, with an approvalDetails block,
 * tax detail lines and SupplierInvoiceLine entries. Taxdetailline is declared here and is also
 * used by CustomerInvoiceRequest, so both invoice directions share its shape.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class SupplierInvoiceRequest
    {
        /// <summary>
        /// documentType is the only Value&lt;T&gt; in this class that is declared without the
        /// nullable marker.
        /// </summary>
        public Value<string> documentType { get; set; }
        public Value<string>? referenceNumber { get; set; }
        public Value<bool>? hold { get; set; }
        public Value<System.DateTime>? date { get; set; }
        public Value<System.DateTime>? origInvoiceDate { get; set; }
        public Value<string>? postPeriod { get; set; }
        public Value<string>? financialPeriod { get; set; }
        public Value<string>? supplierReference { get; set; }
        public Value<string>? supplierNumber { get; set; }
        public Value<string>? locationId { get; set; }
        public Value<string>? currencyId { get; set; }
        public Value<string>? paymentRefNo { get; set; }
        public Value<string>? creditTermsId { get; set; }
        public Value<System.DateTime>? dueDate { get; set; }
        public Value<System.DateTime>? cashDiscountDate { get; set; }
        public Value<string>? note { get; set; }
        public Value<decimal>? exchangeRate { get; set; }
        public Value<string>? branchNumber { get; set; }
        public Value<decimal>? roundingDiffInCurrency { get; set; }
        public Value<string>? taxCalculationMode { get; set; }
        public Value<string>? supplierTaxZone { get; set; }
        public Value<System.DateTime>? payDate { get; set; }
        /// <summary>
        /// amount and vatAmount are header totals kept apart from the lines and taxDetailLines.
        /// This type neither computes them nor checks them against those arrays.
        /// </summary>
        public Value<decimal>? amount { get; set; }
        public Value<decimal>? vatAmount { get; set; }
        public Value<string>? paymentMessage { get; set; }
        public Value<bool>? paySelected { get; set; }
        public Value<bool>? overrideNumberSeries { get; set; }
        public Value<bool>? validateLineDetails { get; set; }
        public Value<string>? description { get; set; }
        public Value<Approvaldetails>? approvalDetails { get; set; }
        public Taxdetailline[] taxDetailLines { get; set; }
        public SupplierInvoiceLine[] invoiceLines { get; set; }
    }
    public class Approvaldetails
    {
        public Value<string>? attachmentID { get; set; }
        public Value<string>? comment { get; set; }
    }

    /// <summary>
    /// Each entry pairs a taxId with a taxableAmount and a vatAmount, all nullable, so an entry may
    /// set only some of them.
    /// </summary>
    public class Taxdetailline
    {
        public Value<string>? taxId { get; set; }
        public Value<decimal>? taxableAmount { get; set; }
        public Value<decimal>? vatAmount { get; set; }
    }
}
