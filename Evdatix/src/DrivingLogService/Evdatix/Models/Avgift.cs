/*
 * JSON shape of a single fee entry. System.Text.Json fills it when `CalculateEvdatix` deserializes
 * a response, reaching it through `EvdatixResponse.Tur`, then `Route.AvgiftsPunkter`, then
 * `AvgiftsPunkt.Avgifter`. Because no serializer options are passed, each `JsonPropertyName` must
 * match the incoming key exactly, including case and spelling. A key that is absent leaves the
 * property at its default, which is null for strings and 0 for doubles.
 */
using System.Text.Json.Serialization;
 
namespace DrivingLogService.Evdatix.Models
{
    public class Avgift
    {
        [JsonPropertyName("Feetype")]
        public string Feetype { get; set; }
 
        [JsonPropertyName("Vehicletype")]
        public string Vehicletype { get; set; }
 
        [JsonPropertyName("Sizetype")]
        public string Sizetype { get; set; }
 
        [JsonPropertyName("Sizetypename")]
        public string Sizetypename { get; set; }
 
        [JsonPropertyName("Rushstart")]
        public string Rushstart { get; set; }
 
        [JsonPropertyName("Rushstop")]
        public string Rushstop { get; set; }
 
        [JsonPropertyName("RushtidsInfo")]
        public string RushtidsInfo { get; set; }
 
        /// <summary>
        /// The four prices are `double` and are read from JSON numbers. Their `Nice` string
        /// counterparts further down are separate keys, and nothing here computes one from the
        /// other.
        /// </summary>
        [JsonPropertyName("Pris")]
        public double Pris { get; set; }
 
        [JsonPropertyName("PrisRabbattert")]
        public double PrisRabbattert { get; set; }
 
        [JsonPropertyName("PrisFerjeForskuddBedrift")]
        public double PrisFerjeForskuddBedrift { get; set; }
 
        [JsonPropertyName("PrisFerjeForskuddPrivat")]
        public double PrisFerjeForskuddPrivat { get; set; }
 
        [JsonPropertyName("PrisNice")]
        public string PrisNice { get; set; }
 
        [JsonPropertyName("PrisRabbatertNice")]
        public string PrisRabbatertNice { get; set; }
 
        [JsonPropertyName("PrisFerjeForskuddBedriftNice")]
        public string PrisFerjeForskuddBedriftNice { get; set; }
 
        [JsonPropertyName("PrisFerjeForskuddPrivatNice")]
        public string PrisFerjeForskuddPrivatNice { get; set; }
 
        [JsonPropertyName("Informasjon")]
        public string Informasjon { get; set; }
 
        /// <summary>
        /// The ids, like `Rushstart` and `Rushstop`, are held as strings. If the response sends a
        /// JSON number for any of them, deserialization throws a `JsonException`, because
        /// number-to-string handling is not enabled.
        /// </summary>
        [JsonPropertyName("Vehicle_type_id")]
        public string Vehicle_type_id { get; set; }
 
        [JsonPropertyName("Size_type_id")]
        public string Size_type_id { get; set; }
 
        [JsonPropertyName("Feetype_id")]
        public string Feetype_id { get; set; }
 
        [JsonPropertyName("Rushperiod_id")]
        public string Rushperiod_id { get; set; }
    }
}
