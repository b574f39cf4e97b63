/*
 * Holds a credit terms id, bound to the JSON field id, and its description.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class CreditTerms
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        public string description { get; set; }
    }
}
