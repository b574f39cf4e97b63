/*
 * Pairs an attribute id with its attribute value for export; both are nullable Value<string>
 * wrappers written under the names given.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public struct AttributeLine
    {
        [JsonProperty("attributeId")]
        public Value<string>? AttributeId { get; set; }

        [JsonProperty("attributeValue")]
        public Value<string>? AttributeValue { get; set; }
    }
}
