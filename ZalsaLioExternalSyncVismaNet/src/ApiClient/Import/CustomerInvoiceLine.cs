/*
 * Models one customer invoice line: item and description, quantity, prices and amounts, account,
 * VAT and sub-account references, discount data, sales order links, deferral settings, term dates
 * and project task. Only Amount and SubAccount carry JsonProperty, which keeps their written keys
 * lowercase; the other members already match their keys.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class CustomerInvoiceLine {
        /// <summary>
        /// Term and start/end dates are non-nullable, so lines without them read as
        /// DateTime.MinValue rather than null.
        /// </summary>
        public DateTime termStartDate { get; set; }
        public DateTime termEndDate { get; set; }
        public bool isRotRutDeductible { get; set; }
        /// <summary>
        /// itemType and lineType are plain strings, so their values are not checked at bind time.
        /// </summary>
        public string itemType { get; set; }
        public Typeofwork typeOfWork { get; set; }
        public decimal deductableAmount { get; set; }
        public Attachment[] attachments { get; set; }
        public Projecttask projectTask { get; set; }
        public string lineType { get; set; }
        public DateTime startDate { get; set; }
        public DateTime endDate { get; set; }
        /// <summary>
        /// The sales order link is kept as three separate strings: shipment number, order type and
        /// order number.
        /// </summary>
        public string soShipmentNbr { get; set; }
        public string soOrderType { get; set; }
        public string soOrderNbr { get; set; }
        public int lineNumber { get; set; }
        public string inventoryNumber { get; set; }
        public string description { get; set; }
        public decimal quantity { get; set; }
        public decimal unitPrice { get; set; }
        public decimal unitPriceInCurrency { get; set; }
        public decimal manualAmount { get; set; }
        public decimal manualAmountInCurrency { get; set; }

        /// <summary>
        /// amount pairs with amountInCurrency; only this one is PascalCase, so the attribute fixes
        /// its written key.
        /// </summary>
        [JsonProperty("amount")]
        public decimal Amount { get; set; }
        public decimal cost { get; set; }
        public decimal amountInCurrency { get; set; }
        public Account account { get; set; }
        public Vatcode vatCode { get; set; }
        public string uom { get; set; }
        public decimal discountPercent { get; set; }
        public decimal discountAmount { get; set; }
        public decimal discountAmountInCurrency { get; set; }
        public bool manualDiscount { get; set; }

        /// <summary>
        /// The attribute pins the lowercase key subaccount. The invoice header leaves its
        /// SubAccount without one.
        /// </summary>
        [JsonProperty("subaccount")]
        public SubAccount SubAccount { get; set; }
        /// <summary>
        /// salesperson is a plain string while seller is a nested object; each binds from its own
        /// key.
        /// </summary>
        public string salesperson { get; set; }
        public Seller seller { get; set; }
        /// <summary>
        /// deferralSchedule is an int that reads as 0 when absent, while deferralCode is a string
        /// that reads as null.
        /// </summary>
        public int deferralSchedule { get; set; }
        public string deferralCode { get; set; }
        public string discountCode { get; set; }
        public string note { get; set; }
        public Branchnumber branchNumber { get; set; }
        public string externalLink { get; set; }
    }
}
