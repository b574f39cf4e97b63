/*
 * Holds the f_id value of the data object in a TelvaVio reply.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi 
{
    public class ResponseData
    {
        [JsonProperty("f_id")]
        public string FId { get; set; }
    }
}
