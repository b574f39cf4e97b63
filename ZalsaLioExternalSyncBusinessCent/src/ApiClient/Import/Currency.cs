using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Rekyl: Valuta
    /// </summary>
    public class Currency
    {
        /// <summary>
        /// Only Code carries data. systemModifiedAt and Guid are non-nullable, so a JSON null in
        /// either fails deserialization.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Valutakod
        /// </summary>
        [JsonProperty("str_code")]
        public string Code { get; set; }

        /// <summary>
        /// När den senast ändrades.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        /// <summary>
        /// Fältet som används för att avgöra unique.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
