/*
 * Shape a project record is deserialized into. Newtonsoft.Json fills each property from the key in
 * its attribute, and the two odata properties have no attribute, so they are matched by their own
 * names.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class ProjectResponse
    {
        // Odata-/odataetag for updates and patches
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

        /// <summary>
        /// Nullable here although CreateProjectRequest sends Closed as a plain int, so a missing
        /// value stays null.
        /// </summary>
        [JsonProperty("int_closed")]
        public int? Closed { get; set; }

        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
