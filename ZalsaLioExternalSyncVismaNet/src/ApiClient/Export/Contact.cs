/*
 * Contact details payload for export, using the same nullable Value<string> wrapping as the
 * address fields, so each field set becomes an object with a value member.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public struct Contact
    {
        [JsonProperty("name")]
        public Value<string>? Name { get; set; }

        [JsonProperty("attention")]
        public Value<string>? Attention { get; set; }

        [JsonProperty("email")]
        public Value<string>? Email { get; set; }

        [JsonProperty("web")]
        public Value<string>? Web { get; set; }

        /// <summary>
        /// The two phone numbers are separate fields, phone1 and phone2, not a list.
        /// </summary>
        [JsonProperty("phone1")]
        public Value<string>? Phone1 { get; set; }

        [JsonProperty("phone2")]
        public Value<string>? Phone2 { get; set; }

        [JsonProperty("fax")]
        public Value<string>? Fax { get; set; }
    }
}
