using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    /// <summary>
    /// str_code keeps its wire name while the other members are renamed. systemModifiedAt and Guid
    /// are non-nullable, so a JSON null in either fails deserialization.
    /// </summary>
    public class ManagerResponse
    {
        /// <summary>
        /// These two bind by their own names, matched case-insensitively on read.
        /// </summary>
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        /// <summary>
        /// Avsändarprofilens ID i Business Central.
        /// </summary>
        [JsonProperty("str_code")]
        public string str_code { get; set; }

        /// <summary>
        /// Avsändarprofilens namn i Business Central.
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Avsändarprofilens email i Business Central.
        /// </summary>
        [JsonProperty("str_email")]
        public string Email { get; set; }

        /// <summary>
        /// Avsändarprofilens telefonnummer i Business Central.
        /// </summary>
        [JsonProperty("str_phone")]
        public string Phone { get; set; }

        /// <summary>
        /// Ska sättas till när denna senast ändrades och anropet gjordes.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        /// <summary>
        /// SystemId, bör vara samma som str_Code i Business Central.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
