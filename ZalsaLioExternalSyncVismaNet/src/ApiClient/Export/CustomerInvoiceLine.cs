/*
 * Describes one line of a customer invoice for the Visma.net API; instances go into the
 * invoiceLines array of CustomerInvoiceRequest. Nearly every field is a nullable Value<T>, so a
 * line carries only the fields the caller sets and the rest stay null. No property has a
 * JsonProperty attribute, so each name is serialized exactly as spelled here.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class CustomerInvoiceLine
    {
        public Value<string>? discountCode { get; set; }
        public Value<bool>? domesticServicesDeductible { get; set; }
        public Value<string>? itemType { get; set; }
        public Value<string>? typeOfWork { get; set; }
        public Value<string>? taskId { get; set; }
        public Value<System.DateTime>? startDate { get; set; }
        public Value<System.DateTime>? endDate { get; set; }
        /// <summary>
        /// Unlike the other fields, operation is a bare string rather than a Value&lt;T&gt;. The
        /// subaccount field below is a bare Segment array, so neither of them is wrapped.
        /// </summary>
        public string operation { get; set; }
        public Value<string>? inventoryNumber { get; set; }
        public Value<int>? lineNumber { get; set; }
        public Value<string>? description { get; set; }
        /// <summary>
        /// quantity and the price and discount amounts here are decimal, whereas
        /// SupplierInvoiceLine declares quantity as int.
        /// </summary>
        public Value<decimal>? quantity { get; set; }
        public Value<decimal>? unitPriceInCurrency { get; set; }
        public Value<decimal>? manualAmountInCurrency { get; set; }
        public Value<string>? accountNumber { get; set; }
        public Value<string>? vatCodeId { get; set; }
        public Value<string>? uom { get; set; }
        public Value<decimal>? discountPercent { get; set; }
        public Value<decimal>? discountAmountInCurrency { get; set; }
        public Value<bool>? manualDiscount { get; set; }
        public Segment[] subaccount { get; set; }
        public Value<string>? salesperson { get; set; }
        public Value<int>? deferralSchedule { get; set; }
        public Value<string>? deferralCode { get; set; }
        public Value<System.DateTime>? termStartDate { get; set; }
        public Value<System.DateTime>? termEndDate { get; set; }
        public Value<string>? note { get; set; }
        public Value<string>? branchNumber { get; set; }
    }
}
