/*
 * Request body for creating a project: Newtonsoft.Json writes each property under the key in its
 * JsonProperty attribute, so the C# names never reach the wire.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class CreateProjectRequest
    {
        [JsonProperty("str_code_of_project")]
        public string ProjectNumber { get; set; }

        [JsonProperty("str_name")]
        public string WorkingSite { get; set; }

        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        [JsonProperty("str_date_of_beginning")]
        public string DateOfBeginning { get; set; }

        [JsonProperty("str_date_of_end")]
        public string DateOfEnd { get; set; }

        /// <summary>
        /// Non-nullable, so an unset value is sent as 0.
        /// </summary>
        [JsonProperty("int_closed")]
        public int Closed { get; set; }
    }
}
