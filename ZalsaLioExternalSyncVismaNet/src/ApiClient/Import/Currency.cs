/*
 * Describes a currency by id, description and symbol, with flags for base and accounting use and
 * its number of decimal places.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Currency
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        public string description { get; set; }
        public string symbol { get; set; }
        public bool isBaseCurrency { get; set; }
        public int decimalPrecision { get; set; }
        public bool isUsedForAccounting { get; set; }
    }
}
