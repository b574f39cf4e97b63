namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// Models one supplier invoice line: item and description, quantity and unit, costs and
    /// discounts in base and document currency, account, sub-account and VAT references, purchase
    /// order and receipt links, deferral, branch, project and task, attachments, retainage and term
    /// dates. Costs, discounts and retainage are PascalCase with JsonProperty naming their keys.
    /// </summary>
    public class SupplierInvoiceLine {
        public int lineNumber { get; set; }
        public string inventoryNumber { get; set; }
        public string externalInventoryId { get; set; }
        public bool stockItem { get; set; }
        public string transactionDescription { get; set; }

        /// <summary>
        /// Quantity, costs and discounts are decimals, so missing keys read as 0 and cannot be told
        /// apart from an explicit zero.
        /// </summary>
        [JsonProperty("quantity")]
        public decimal Quantity { get; set; }
        public string uom { get; set; }

        [JsonProperty("unitCost")]
        public decimal UnitCost { get; set; }

        [JsonProperty("unitCostInCurrency")]
        public decimal UnitCostInCurrency { get; set; }

        [JsonProperty("cost")]
        public decimal Cost { get; set; }

        [JsonProperty("costInCurrency")]
        public decimal CostInCurrency { get; set; }

        [JsonProperty("discountPercent")]
        public decimal DiscountPercent { get; set; }
        [JsonProperty("discountAmount")]
        public decimal DiscountAmount { get; set; }

        [JsonProperty("discountAmountInCurrency")]
        public decimal DiscountAmountInCurrency { get; set; }

        [JsonProperty("discountUnitCost")]
        public decimal DiscountUnitCost { get; set; }

        [JsonProperty("discountUnitCostInCurrency")]
        public decimal DiscountUnitCostInCurrency { get; set; }
        public bool manualDiscount { get; set; }

        public Account account { get; set; }

        /// <summary>
        /// SubAccount has no JsonProperty here. Default serialization writes the key SubAccount,
        /// while reading binds subaccount case-insensitively.
        /// </summary>
        public SubAccount SubAccount { get; set; }
        public int deferralSchedule { get; set; }
        public string deferralScheduleNbr { get; set; }
        public string deferralCode { get; set; }
        public Vatcode vatCode { get; set; }
        /// <summary>
        /// The purchase order link uses a string order number and an int line number; the receipt
        /// link is built the same way.
        /// </summary>
        public string poNumber { get; set; }
        public int poLineNr { get; set; }
        public string poReceiptNbr { get; set; }
        public int poReceiptLineNbr { get; set; }
        public Branchnumber branchNumber { get; set; }
        public string note { get; set; }
        public string splitHierarchy { get; set; }
        public Project project { get; set; }
        public Projecttask projectTask { get; set; }
        public Attachment[] attachments { get; set; }

        /// <summary>
        /// RetainagePercent binds to retainagePct. The names differ beyond case, so the value binds
        /// only through this attribute.
        /// </summary>
        [JsonProperty("retainagePct")]
        public decimal RetainagePercent { get; set; }

        /// <summary>
        /// CurrencyRetainageAmount binds to curyRetainageAmt and, like the percentage, needs this
        /// attribute to bind at all.
        /// </summary>
        [JsonProperty("curyRetainageAmt")]
        public decimal CurrencyRetainageAmount { get; set; }
        /// <summary>
        /// Term dates are non-nullable, so lines without a term read as DateTime.MinValue.
        /// </summary>
        public DateTime termStartDate { get; set; }
        public DateTime termEndDate { get; set; }
    }
}
