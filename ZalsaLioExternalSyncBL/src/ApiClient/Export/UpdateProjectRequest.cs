/*
 * JSON body for updating a project. WorkingSite is sent under the str_name key, and Closed is a
 * non-nullable int, so it always has a value, 0 if unset.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class UpdateProjectRequest
    {
        [JsonProperty("str_name")]
        public string WorkingSite { get; set; }

        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        [JsonProperty("str_date_of_beginning")]
        public string DateOfBeginning { get; set; }

        [JsonProperty("str_date_of_end")]
        public string DateOfEnd { get; set; }

        [JsonProperty("int_closed")]
        public int Closed { get; set; }
    }
}
