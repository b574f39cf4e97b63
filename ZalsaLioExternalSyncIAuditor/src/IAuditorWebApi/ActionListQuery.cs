/*
 * JSON body for the action list request: a paging offset plus filters, each serialized as its own
 * object.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class ActionListQuery
    {
        [Newtonsoft.Json.JsonProperty("offset")]
        public int Offset { get; set; }
        [Newtonsoft.Json.JsonProperty("filters")]
        public IEnumerable<Dictionary<string, IFilter>> Filters { get; set; }
    }
}
