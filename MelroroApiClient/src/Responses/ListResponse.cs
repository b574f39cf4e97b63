/*
 * Paged list envelope: one page of rows plus page, page count and total count, each bound to a
 * camelCase JSON key.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Melroro.ApiClient.Responses
{
    public class ListResponse<T>
    {
        [JsonProperty("rows")]
        public List<T> Rows { get; set; }

        [JsonProperty("page")]
        public int Page { get; set; }

        [JsonProperty("pageCount")]
        public int PageCount { get; set; }

        [JsonProperty("totalCount")]
        public int TotalCount { get; set; }
    }
}
