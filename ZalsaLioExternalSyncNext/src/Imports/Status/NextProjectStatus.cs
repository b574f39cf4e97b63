/*
 * Maps a project status, whose Code WorkorderSync looks up by Id to decide invoicing.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.Imports.Status
{
    public class NextProjectStatus
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("code")]
        public int Code { get; set; }
    }
}
