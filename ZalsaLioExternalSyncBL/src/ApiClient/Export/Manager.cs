/*
 * JSON shapes for a manager record. ManagerRequest is written with a code, name, email and phone,
 * and ManagerResponse reads the same keys back along with a modification timestamp and a guid_id.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class ManagerRequest
    {
        /// <summary>
        /// The Id is sent under str_code, and ManagerResponse reads that key into a property named
        /// str_code.
        /// </summary>
        [JsonProperty("str_code")]
        public string Id { get; set; }

        [JsonProperty("str_name")]
        public string Name { get; set; }

        [JsonProperty("str_email")]
        public string Email { get; set; }

        [JsonProperty("str_phone")]
        public string Phone { get; set; }

    }

    public class ManagerResponse
    {
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("str_code")]
        public string str_code { get; set; }

        [JsonProperty("str_name")]
        public string Name { get; set; }

        [JsonProperty("str_email")]
        public string Email { get; set; }

        [JsonProperty("str_phone")]
        public string Phone { get; set; }

        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }

    }
}
