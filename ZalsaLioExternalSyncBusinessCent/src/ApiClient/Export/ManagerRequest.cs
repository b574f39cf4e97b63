/*
 * Body for a manager record: code, name, email and phone, each serialized under its JSON key.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class ManagerRequest
    {
        /// <summary>
        /// ID i BC
        /// </summary>
        [JsonProperty("str_code")]
        public string Id { get; set; }

        /// <summary>
        /// Namn i BC
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Email and phone are free strings, and nothing here checks their format.
        /// </summary>
        [JsonProperty("str_email")]
        public string Email { get; set; }

        [JsonProperty("str_phone")]
        public string Phone { get; set; }
    }
}
