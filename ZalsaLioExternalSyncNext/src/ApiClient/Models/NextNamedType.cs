/*
 * Id and name pair deserialized from the measuring method type and transportation type lists.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextNamedType
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }
        [JsonPropertyName("name")] 
        public string Name { get; set; }
    }
}
