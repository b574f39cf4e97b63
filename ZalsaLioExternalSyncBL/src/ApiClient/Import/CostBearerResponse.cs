/*
 * Json.NET target for one cost bearer record with id, name, closed flag and comment; a missing
 * "closed" key leaves Closed false.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class CostBearerResponse
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("closed")]
        public bool Closed { get; set; }

        [JsonProperty("comment")]
        public string Comment { get; set; }
    }
}
