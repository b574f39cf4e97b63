/*
 * Fields sent when a fuel record is added or updated; requests are serialized as this declared
 * type, so subclass properties are not written.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextResourceFuelBase
    {
        [JsonPropertyName("resourceid")]
        public int ResourceId { get; set; }

        [JsonPropertyName("fueltypeid")]
        public int FuelTypeId { get; set; }

        [JsonPropertyName("consumption")]
        public decimal Consumption { get; set; }

        [JsonPropertyName("measureitemunitid")]
        public int MeasureItemUnitId { get; set; }
    }
}
