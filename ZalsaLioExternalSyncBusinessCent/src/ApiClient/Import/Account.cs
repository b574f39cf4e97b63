/*
 * Maps an account record read from the remote API, with its number, name, flags, modification time
 * and a unique Guid.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class Account
    {
        /// <summary>
        /// It has no JsonProperty, so it binds only to a JSON key matching its own name.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Kontonr
        /// </summary>
        [JsonProperty("str_number")]
        public string Number { get; set; }

        /// <summary>
        /// Namn
        /// </summary>
        [JsonProperty("str_text")]
        public string Name { get; set; }

        /// <summary>
        /// Inaktiv
        /// </summary>
        [JsonProperty("int_inactive")]
        public bool Inactive { get; set; }

        /// <summary>
        /// Uppdaterad
        /// </summary>
        [JsonProperty("time_modified")]
        public DateTime time_modified { get; set; }

        /// <summary>
        /// A non-nullable Guid, so a record without guid_id reads as Guid.Empty.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
        /// <summary>
        /// Går inte att exportera till fakturor
        /// </summary>
        [JsonProperty("int_exclude_from_invoice")]
        public bool NoExport { get; set; }
        /// <summary>
        /// Unlike the bool flags above, these two are nullable ints, so a missing key stays null
        /// instead of becoming false.
        /// </summary>
        [JsonProperty("int_projectallowed")]
        public int? ProjectAllowed { get; set; }
        [JsonProperty("int_profitcentreallowed")]
        public int? ProfitCentreAllowed { get; set; }
    }
}
