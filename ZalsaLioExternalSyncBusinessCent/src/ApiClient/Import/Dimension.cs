using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// En dimension i Rekyl
    /// </summary>
    public class Dimension
    {
        /// <summary>
        /// Guid, not Code, is the field named as unique, so Code may repeat across the kinds given
        /// in str_dimension. Inactive, time_modified and Guid are non-nullable and fail on a JSON
        /// null.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Avdelning / Bransch / Resultatställe / Kostnadsställe / Uppdrag / Konto 1-6, används i öppningskällan för att avgöra vilket fält som töms.
        /// </summary>
        [JsonProperty("str_dimension")]
        public string str_dimension { get; set; }

        /// <summary>
        /// Kortnamn
        /// </summary>
        [JsonProperty("str_code")]
        public string Code { get; set; }

        /// <summary>
        /// Namn
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Inaktiv
        /// </summary>
        [JsonProperty("int_inactive")]
        public bool Inactive { get; set; }

        /// <summary>
        /// Senast ändrad
        /// </summary>
        [JsonProperty("time_modified")]
        public DateTime time_modified { get; set; }

        /// <summary>
        /// Fältet som används för att avgöra unique.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
