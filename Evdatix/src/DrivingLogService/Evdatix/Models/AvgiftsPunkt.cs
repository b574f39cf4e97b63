/*
 * JSON shape of one toll point reported along a route, found in `Route.AvgiftsPunkter`. Its
 * `Avgifter` list holds the fee entries for that point. Binding is by exact key name, because
 * `CalculateEvdatix` deserializes without options. Most values, including coordinates, radius and
 * discounts, arrive as strings and are not parsed or checked anywhere in the shown code.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
 
namespace DrivingLogService.Evdatix.Models
{
    public class AvgiftsPunkt
    {
        [JsonPropertyName("Feetype_id")]
        public string Feetype_id { get; set; }
 
        [JsonPropertyName("Ring_id")]
        public string Ring_id { get; set; }
 
        [JsonPropertyName("Ring")]
        public string Ring { get; set; }
 
        [JsonPropertyName("Country")]
        public string Country { get; set; }
 
        [JsonPropertyName("Valuta")]
        public string Valuta { get; set; }
 
        [JsonPropertyName("Unntatt")]
        public string Unntatt { get; set; }
 
        [JsonPropertyName("Navn")]
        public string Navn { get; set; }
 
        [JsonPropertyName("Vegnr")]
        public string Vegnr { get; set; }
 
        /// <summary>
        /// Coordinates here are strings, unlike the `double` values in `Coordinate` and
        /// `CoordinateWithOffset`, so comparing them with the input waypoints needs explicit
        /// parsing.
        /// </summary>
        [JsonPropertyName("Latitude")]
        public string Latitude { get; set; }
 
        [JsonPropertyName("Longitude")]
        public string Longitude { get; set; }
 
        [JsonPropertyName("Retning")]
        public string Retning { get; set; }
 
        [JsonPropertyName("Punktradius")]
        public string Punktradius { get; set; }
 
        /// <summary>
        /// `Timesregel` and `Autopass` are `bool`, so the response must carry JSON true or false
        /// for them. A string or number value makes deserialization throw.
        /// </summary>
        [JsonPropertyName("Timesregel")]
        public bool Timesregel { get; set; }
 
        [JsonPropertyName("Lokalrabatt")]
        public string Lokalrabatt { get; set; }
 
        [JsonPropertyName("Autopassrabatt")]
        public string Autopassrabatt { get; set; }
 
        [JsonPropertyName("LNullutslipprabatt")]
        public string LNullutslipprabatt { get; set; }
 
        [JsonPropertyName("SNullutslipprabatt")]
        public string SNullutslipprabatt { get; set; }
 
        [JsonPropertyName("Mndtak")]
        public string Mndtak { get; set; }
 
        [JsonPropertyName("Informasjon")]
        public string Informasjon { get; set; }
 
        [JsonPropertyName("Bomselskapurl")]
        public string Bomselskapurl { get; set; }
 
        [JsonPropertyName("Autopass")]
        public bool Autopass { get; set; }
 
        [JsonPropertyName("Kommune")]
        public string Kommune { get; set; }
 
        [JsonPropertyName("Passeringstid_Est")]
        public string Passeringstid_Est { get; set; }
 
        [JsonPropertyName("TimesregelNavn")]
        public string TimesregelNavn { get; set; }
 
        [JsonPropertyName("Passeringsretning")]
        public string Passeringsretning { get; set; }
 
        /// <summary>
        /// Null when the key is missing, so code walking the fees should check for null rather than
        /// expect an empty list.
        /// </summary>
        [JsonPropertyName("Avgifter")]
        public List<Avgift> Avgifter { get; set; }
    }
}
