/*
 * Top-level response wrapper. `CalculateEvdatix` deserializes into it and returns only the first
 * `Route` in `Tur`.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
 
namespace DrivingLogService.Evdatix.Models
{
        public class EvdatixResponse
        {
            [JsonPropertyName("Tur")]
            public List<Route> Tur { get; set; }
        }
}
