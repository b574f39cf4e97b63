/*
 * JSON shape of one route in the response's `Tur` list. It carries distance, duration and cost
 * figures as numbers plus text keys of their own, the encoded polyline strings, and the toll
 * points passed. Keys bind case-sensitively and exactly as written in each attribute.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
 
namespace DrivingLogService.Evdatix.Models
{
    public class Route
    {
        [JsonPropertyName("Name")]
        public string Name { get; set; }
 
        [JsonPropertyName("DistanseNice")]
        public string DistanseNice { get; set; }
 
        [JsonPropertyName("RoadDistanseNice")]
        public string RoadDistanseNice { get; set; }
 
        [JsonPropertyName("TidNice")]
        public string TidNice { get; set; }
 
        [JsonPropertyName("KostnadNice")]
        public string KostnadNice { get; set; }
 
        [JsonPropertyName("RabattertNice")]
        public string RabattertNice { get; set; }
 
        /// <summary>
        /// Whole-number JSON values. A fractional number in `Meters`, `RoadMeters` or `Seconds`
        /// would make deserialization throw.
        /// </summary>
        [JsonPropertyName("Meters")]
        public int Meters { get; set; }
 
        [JsonPropertyName("RoadMeters")]
        public int RoadMeters { get; set; }
 
        [JsonPropertyName("Seconds")]
        public int Seconds { get; set; }
 
        [JsonPropertyName("Kostnad")]
        public double Kostnad { get; set; }
 
        [JsonPropertyName("Rabattert")]
        public double Rabattert { get; set; }
 
        /// <summary>
        /// The key starts in lower case, unlike the others, and must stay that way to bind.
        /// </summary>
        [JsonPropertyName("listPolylinePointsEncoded")]
        public List<string> listPolylinePointsEncoded { get; set; }
 
        [JsonPropertyName("AvgiftsPunkter")]
        public List<AvgiftsPunkt> AvgiftsPunkter { get; set; }
    }
}
