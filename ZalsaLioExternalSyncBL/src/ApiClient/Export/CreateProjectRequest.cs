using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    /// <summary>
    /// Represents a request to create a new project.
    /// </summary>
    public class CreateProjectRequest
    {
        /// <summary>
        /// Gets or sets the project code.
        /// </summary>
        [JsonProperty("str_code_of_project")]
        public string ProjectNumber { get; set; }

        /// <summary>
        /// Working site.
        /// </summary>
        [JsonProperty("str_name")]
        public string WorkingSite { get; set; }

        /// <summary>
        /// Gets or sets the customer number.
        /// </summary>
        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        /// <summary>
        /// Gets or sets the beginning date.
        /// </summary>
        [JsonProperty("str_date_of_beginning")]
        public string DateOfBeginning { get; set; }

        /// <summary>
        /// Gets or sets the ending date.
        /// </summary>
        [JsonProperty("str_date_of_end")]
        public string DateOfEnd { get; set; }

        /// <summary>
        /// Gets or sets the closed flag.
        /// </summary>
        [JsonProperty("int_closed")]
        public int Closed { get; set; }
    }
}
