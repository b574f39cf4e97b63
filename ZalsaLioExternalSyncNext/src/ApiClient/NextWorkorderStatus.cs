/*
 * Deserialization target binding the JSON fields id and numeric code for a work order status.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public class NextWorkorderStatus
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("code")]
        public int Code { get; set; }
    }
}
