/*
 * Models one credit note line: item number and text, quantity, unit price, amounts, cost, discount
 * data, and account, sub-account, VAT and branch references. Only Amount and SubAccount have
 * PascalCase names; their JsonProperty attributes keep the written keys lowercase.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using Newtonsoft.Json;

    public class CustomerCreditNoteLine {
        public int lineNumber { get; set; }
        public string inventoryNumber { get; set; }
        public string description { get; set; }
        public decimal quantity { get; set; }
        public decimal unitPrice { get; set; }
        public decimal unitPriceInCurrency { get; set; }
        public decimal manualAmount { get; set; }
        public decimal manualAmountInCurrency { get; set; }

        /// <summary>
        /// Reading would also match amount case-insensitively, but on write the attribute is what
        /// keeps the key amount rather than Amount.
        /// </summary>
        [JsonProperty("amount")]
        public decimal Amount { get; set; }
        public decimal cost { get; set; }
        public decimal amountInCurrency { get; set; }
        public string uom { get; set; }

        /// <summary>
        /// The key is all lowercase, subaccount, so without this attribute default serialization
        /// would write SubAccount.
        /// </summary>
        [JsonProperty("subaccount")]
        public SubAccount SubAccount { get; set; }
        public Account account { get; set; }
        public Vatcode vatCode { get; set; }
        public decimal discountPercent { get; set; }
        public decimal discountAmount { get; set; }
        public decimal discountAmountInCurrency { get; set; }
        public bool manualDiscount { get; set; }
        /// <summary>
        /// deferralSchedule is an int, so a missing key reads as 0.
        /// </summary>
        public int deferralSchedule { get; set; }
        public Branchnumber branchNumber { get; set; }
    }
}
