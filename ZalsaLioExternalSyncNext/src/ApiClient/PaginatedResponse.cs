/*
 * Generic JSON shape for one result page: its page value, the pages count, and the items list of
 * T.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public class PaginatedResponse<T>
    {
        [JsonPropertyName("page")]
        public int Page { get; set; }

        [JsonPropertyName("pages")]
        public int Pages { get; set; }

        [JsonPropertyName("items")]
        public List<T> Items { get; set; }
    }
}
