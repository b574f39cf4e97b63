/*
 * Postal address payload sent on export. Each field is written under the camel-case name in its
 * JsonProperty attribute and wrapped in a nullable Value<string>, so a set field appears in JSON
 * as an object holding a value member.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public struct Address
    {
        [JsonProperty("addressLine1")]
        public Value<string>? AddressLine1 { get; set; }

        [JsonProperty("addressLine2")]
        public Value<string>? AddressLine2 { get; set; }
        
        [JsonProperty("addressLine3")]
        public Value<string>? AddressLine3 { get; set; }

        [JsonProperty("postalCode")]
        public Value<string>? PostalCode { get; set; }

        [JsonProperty("city")]
        public Value<string>? City { get; set; }

        /// <summary>
        /// CountryId is a plain string and is sent exactly as given, with no check here.
        /// </summary>
        [JsonProperty("countryId")]
        public Value<string>? CountryId { get; set; }

        [JsonProperty("county")]
        public Value<string>? County { get; set; }
    }    
}
