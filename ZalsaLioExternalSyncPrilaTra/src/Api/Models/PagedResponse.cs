/*
 * Generic page of results: item count, items, and a token for fetching further pages.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.PrilaTra.Api.Models
{
    public class PagedResponse<T>
    {
        public int Count { get; set; }
        public List<T> Items { get; set; }
        public string ContinuationToken { get; set; }
    }
}
