/*
 * Deserialization target for a project, mapping the JSON fields id and projectstatusid to
 * properties.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public class NextProject
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("projectstatusid")]
        public int StatusId { get; set; }
    }
}
