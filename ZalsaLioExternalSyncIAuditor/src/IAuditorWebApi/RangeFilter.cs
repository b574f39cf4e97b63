/*
 * Date range filter with optional from and to bounds; GetActionList sets only from.
 */
namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class RangeFilter : IFilter
    {
        [Newtonsoft.Json.JsonProperty("from")]
        public DateFilter From { get; set; }
        [Newtonsoft.Json.JsonProperty("to")]
        public DateFilter To { get; set; }
    }
}
