/*
 * Json.NET target for one account record, mapping each camelCase JSON key onto a property. A
 * missing "closed" key leaves Closed false, and every other missing field stays null.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class AccountResponse
    {
        [JsonProperty("closed")]
        public bool Closed { get; set; }

        [JsonProperty("comment")]
        public string Comment { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("unit")]
        public string Unit { get; set; }

        [JsonProperty("vatCode")]
        public string VatCode { get; set; }
    }
}
