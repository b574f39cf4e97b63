/*
 * Partial body for UpdateResourceTypes; a null id is left out of the JSON, so the PUT carries only
 * the type ids that are set.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextResourceTypes
    {
        [JsonPropertyName("measuringmethodid")]
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public int? MeasuringMethodId { get; set; }
        [JsonPropertyName("transportationtypeid")]
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)]
        public int? TransportationTypeId { get; set; }
    }
}
