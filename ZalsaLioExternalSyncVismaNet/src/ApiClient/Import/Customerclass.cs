/*
 * Holds a customer class as an id and a description. The PascalCase properties are pinned by
 * JsonProperty to their lowercase keys.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using Newtonsoft.Json;

    public class Customerclass {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }
    }
}
