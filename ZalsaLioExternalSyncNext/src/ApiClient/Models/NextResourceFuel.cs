/*
 * A fuel record as the API returns it: the base's fields plus id, created and changed timestamps,
 * and user ids. Add and update calls serialize only the base type, so these extra fields are only
 * ever read from responses.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextResourceFuel : NextResourceFuelBase
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("created")]
        public DateTime Created { get; set; }

        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }

        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }

        [JsonPropertyName("changeduserid")]
        public int? ChangedUserId { get; set; }

        [JsonPropertyName("consumptionunitid")]
        public int? ConsumptionUnitId { get; set; }
        
    }
}
