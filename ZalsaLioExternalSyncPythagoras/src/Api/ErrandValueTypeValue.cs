/*
 * Holds the stored value of one value type on an errand; the client reads it, replaces value and
 * searchableValue, and sends the whole object back, so the other fields travel unchanged.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public class ErrandValueTypeValue
    {
        [JsonPropertyName("id")]
        public int id { get; set; }

        [JsonPropertyName("uid")]
        public string uid { get; set; }

        [JsonPropertyName("version")]
        public int version { get; set; }

        [JsonPropertyName("created")]
        public long created { get; set; }

        [JsonPropertyName("updated")]
        public long updated { get; set; }

        [JsonPropertyName("value")]
        public string value { get; set; }

        [JsonPropertyName("searchableValue")]
        public string searchableValue { get; set; }

        /// <summary>
        /// Typed as object, so System.Text.Json fills it with a JsonElement or null rather than a
        /// parsed date.
        /// </summary>
        [JsonPropertyName("dateValue")]
        public object dateValue { get; set; }
    }
}
