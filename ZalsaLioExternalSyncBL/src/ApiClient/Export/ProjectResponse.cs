/*
 * Data shape for a project read from JSON. Its dates are kept as raw strings and Closed as a
 * nullable int, while Json.NET parses systemModifiedAt into a DateTime.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class ProjectResponse
    {
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("str_name")]
        public string Name { get; set; }

        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        [JsonProperty("str_code_of_project")]
        public string ProjectNumber { get; set; }

        [JsonProperty("str_date_of_beginning")]
        public string DateOfBeginning { get; set; }

        [JsonProperty("str_date_of_end")]
        public string DateOfEnd { get; set; }

        [JsonProperty("int_closed")]
        public int? Closed { get; set; }

        /// <summary>
        /// Non-nullable, so a JSON null here makes deserialization throw, while a missing key
        /// leaves the default DateTime.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
