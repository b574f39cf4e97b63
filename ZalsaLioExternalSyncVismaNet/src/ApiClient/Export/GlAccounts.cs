/*
 * Ledger account settings for export. Each main account is a nullable Value<string>, while each
 * matching subaccount is a list of Segment entries that gives one value per segment id. Sales
 * accounts come in plain, EU and outside-EU variants for goods and for services.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    /// <summary>
    /// A single subaccount segment, written as a bare int id and a bare string value with no Value
    /// wrapper.
    /// </summary>
    public struct Segment
    {
        [JsonProperty("segmentId")]
        public int SegmentId { get; set; }

        /// <summary>
        /// The C# property is named Value, but it is written to JSON as segmentValue.
        /// </summary>
        [JsonProperty("segmentValue")]
        public string Value { get; set; }
    }

    /// <summary>
    /// Because this is a struct, a default instance leaves every account null and every subaccount
    /// list null.
    /// </summary>
    public struct GlAccounts
    {
        [JsonProperty("sales")]
        public Value<string>? Sales { get; set; }

        [JsonProperty("salesEU")]
        public Value<string>? SalesEU { get; set; }

        [JsonProperty("salesOutsideEU")]
        public Value<string>? SalesOutsideEU { get; set; }

        [JsonProperty("salesServices")]
        public Value<string>? SalesServices { get; set; }

        [JsonProperty("salesServicesEU")]
        public Value<string>? SalesServicesEU { get; set; }

        [JsonProperty("salesServicesOutsideEU")]
        public Value<string>? SalesServicesOutsideEU { get; set; }

        [JsonProperty("customerLedgerAccount")]
        public Value<string>? CustomerLedgerAccount { get; set; }

        /// <summary>
        /// The subaccount lists default to null, not empty, until a caller assigns them.
        /// </summary>
        [JsonProperty("customerLedgerSubaccount")]
        public List<Segment> CustomerLedgerSubaccount { get; set; }

        [JsonProperty("discountAccount")]
        public Value<string>? DiscountAccount { get; set; }

        [JsonProperty("discountSubaccount")]
        public List<Segment> DiscountSubaccount { get; set; }

        [JsonProperty("freightAccount")]
        public Value<string>? FreightAccount { get; set; }

        [JsonProperty("freightSubaccount")]
        public List<Segment> FreightSubaccount { get; set; }

        [JsonProperty("cashDiscountAccount")]
        public Value<string>? CashDiscountAccount { get; set; }

        [JsonProperty("cashDiscountSubaccount")]
        public List<Segment> CashDiscountSubaccount { get; set; }
        
        [JsonProperty("prepaymentAccount")]
        public Value<string>? PrepaymentAccount { get; set; }
        
        [JsonProperty("prepaymentSubaccount")]
        public List<Segment> PrepaymentSubaccount { get; set; }
    }
}
