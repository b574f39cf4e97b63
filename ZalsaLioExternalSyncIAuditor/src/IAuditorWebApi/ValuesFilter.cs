/*
 * Filter shapes for the action list query: ValuesFilter tests a field against several values, for
 * example with IN, and DateFilter compares one date, for example with GTE.
 */
using System;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class ValuesFilter : IFilter
    {
        [Newtonsoft.Json.JsonProperty("operator")]
        public string Operator { get; set; }
        [Newtonsoft.Json.JsonProperty("value")]
        public string[] Values { get; set; }
    }

    public class DateFilter
    {
        [Newtonsoft.Json.JsonProperty("operator")]
        public string Operator { get; set; }
        [Newtonsoft.Json.JsonProperty("value")]
        public DateTime Date { get; set; }
    }
}
