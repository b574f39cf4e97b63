/*
 * JSON shape of an item unit returned by ListItemUnits, with each property mapped to the API's
 * lowercase field name.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient.Models
{
    public class NextItemUnit
    {
         [JsonPropertyName("id")]

        public int Id { get; set; }

        /// <summary>
        /// This is nullable, so a null or absent changed value becomes null, whereas Created falls
        /// back to default(DateTime).
        /// </summary>
        [JsonPropertyName("changed")]
        public DateTime? Changed { get; set; }

        [JsonPropertyName("created")]
        public DateTime Created { get; set; }

        [JsonPropertyName("name")]
        public string Name { get; set; }

        [JsonPropertyName("description")]
        public string Description { get; set; }

        [JsonPropertyName("externalcode")]
        public string ExternalCode { get; set; }
    }
}
