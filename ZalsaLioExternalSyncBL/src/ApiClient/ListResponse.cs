/*
 * Generic wrapper for one page of a paged listing, holding paging counters, an optional date range
 * and the rows found under the "data" key.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient
{
    public class ListResponse<T>
    {
        [JsonProperty("endDate")]
        public string EndDate { get; set; }
        
        [JsonProperty("offset")]
        public int Offset { get; set; }
        
        [JsonProperty("pageRequested")]
        public int PageRequested { get; set; }
        
        [JsonProperty("rowsRequested")]
        public int RowsRequested { get; set; }
        
        [JsonProperty("rowsReturned")]
        public int RowsReturned { get; set; }
        
        /// <summary>
        /// ListWithPaging keeps requesting pages while its next page number is at most this value.
        /// </summary>
        [JsonProperty("totalPages")]
        public int TotalPages { get; set; }
        
        [JsonProperty("totalRows")]
        public int TotalRows { get; set; }
        
        [JsonProperty("startDate")]
        public string StartDate { get; set; }
        
        /// <summary>
        /// Null when the body has no "data" key, and ListWithPaging treats that as a failed call.
        /// </summary>
        [JsonProperty("data")]
        public List<T> Values { get; set; }
    }
}
