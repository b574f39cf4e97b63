/*
 * Json.NET target for one currency record. Buy and sell rates are nullable doubles, not decimals,
 * and they stay null when absent, as EntityId does.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class CurrencyResponse
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("buy")]
        public double? Buy { get; set; }

        [JsonProperty("sell")]
        public double? Sell { get; set; }

        [JsonProperty("entityId")]
        public int? EntityId { get; set; }
    }
}
