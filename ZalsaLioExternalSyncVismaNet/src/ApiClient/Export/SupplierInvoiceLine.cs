/*
 * Describes one line of a supplier invoice for the Visma.net API, used in the invoiceLines array
 * of SupplierInvoiceRequest. Three small types here refer to purchase orders and purchase receipt
 * lines by number and line number. Scalars are nullable Value<T>, so unset fields stay null, while
 * operation and subaccount are not wrapped.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class SupplierInvoiceLine
    {
        public string operation { get; set; }
        public Value<int>? lineNumber { get; set; }
        public Value<string>? inventoryNumber { get; set; }
        public Value<string>? transactionDescription { get; set; }
        /// <summary>
        /// quantity and the three discount fields are int here, while unitCostInCurrency and
        /// costInCurrency are decimal. Only whole-number quantities and discounts fit in this line
        /// type.
        /// </summary>
        public Value<int>? quantity { get; set; }
        public Value<string>? uom { get; set; }
        public Value<decimal>? unitCostInCurrency { get; set; }
        public Value<decimal>? costInCurrency { get; set; }
        public Value<int>? discountPercent { get; set; }
        public Value<int>? discountAmountInCurrency { get; set; }
        public Value<int>? discountUnitCostInCurrency { get; set; }
        public Value<bool>? manualDiscount { get; set; }
        public Value<string>? accountNumber { get; set; }
        public Value<int>? deferralSchedule { get; set; }
        public Value<string>? deferralCode { get; set; }
        public Value<string>? vatCodeId { get; set; }
        public Value<string>? branch { get; set; }
        public Value<string>? note { get; set; }
        public Value<string>? projectId { get; set; }
        public Value<string>? projectTaskId { get; set; }
        /// <summary>
        /// splitLine, undoSplitLine and splitHierarchy are independent fields, and nothing in this
        /// type ties them together.
        /// </summary>
        public Value<bool>? splitLine { get; set; }
        public Value<bool>? undoSplitLine { get; set; }
        public Value<string>? splitHierarchy { get; set; }
        public Value<System.DateTime>? termStartDate { get; set; }
        public Value<System.DateTime>? termEndDate { get; set; }
        public Value<string>? branchNumber { get; set; }
        public Segment[] subaccount { get; set; }
    }

    public class Linkline
    {
        public Value<string>? purchaseType { get; set; }
        public Value<string>? purchaseNumber { get; set; }
        public Value<int>? purchaseLineNbr { get; set; }
    }

    /// <summary>
    /// Every numeric field here is an int, including unitCostInCurrency and costInCurrency, unlike
    /// the decimal cost fields on SupplierInvoiceLine.
    /// </summary>
    public class Addporeceiptline
    {
        public Value<string>? poReceiptNumber { get; set; }
        public Value<int>? poReceiptLineNumber { get; set; }
        public Value<int>? quantity { get; set; }
        public Value<int>? unitCostInCurrency { get; set; }
        public Value<int>? costInCurrency { get; set; }
    }

    public class Addpurchaseorder
    {
        public Value<string>? poOrderNumber { get; set; }
    }
}
