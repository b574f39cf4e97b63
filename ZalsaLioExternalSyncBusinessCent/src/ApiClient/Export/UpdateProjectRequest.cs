/*
 * Body for updating a project: site name, customer number, start and end dates as preformatted
 * strings, and a closed flag.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class UpdateProjectRequest
    {
        /// <summary>
        /// WorkingSite is serialized as the project's str_name key.
        /// </summary>
        [JsonProperty("str_name")]
        public string WorkingSite { get; set; }

        /// <summary>
        /// Kundnummer i BC
        /// </summary>
        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        /// <summary>
        /// Formatted as yyyymmdd-hh:mm:ss
        /// </summary>
        [JsonProperty("str_date_of_beginning")]
        public string DateOfBeginning { get; set; }

        /// <summary>
        /// Formatted as yyyymmdd-hh:mm:ss
        /// </summary>
        [JsonProperty("str_date_of_end")]
        public string DateOfEnd { get; set; }

        /// <summary>
        /// A non-nullable int, so Closed is always sent, as 0 when it was never set.
        /// </summary>
        [JsonProperty("int_closed")]
        public int Closed { get; set; }
    }
}
