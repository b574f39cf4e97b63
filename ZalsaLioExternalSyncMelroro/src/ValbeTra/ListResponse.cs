/*
 * One page of rows of type T, with the page number, the page count and the total row count across
 * all pages.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ListResponse<T>
    {
        [JsonPropertyName("rows")]
        public T[] Rows { get; set; }

        [JsonPropertyName("page")]
        public int Page { get; set; }

        [JsonPropertyName("pageCount")]
        public int PageCount { get; set; }

        [JsonPropertyName("totalCount")]
        public int TotalCount { get; set; }
    }
}
