/*
 * Maps a verification row read from the remote API: amount, account, date, profit centre, project,
 * six extra dimension fields and a unique Guid.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Rekyl: Verifikationer
    /// </summary>
    public class Verification
    {
        public string odataetag { get; set; }

        /// <summary>
        /// RowId comes from int_verification and is nullable, so a missing number stays null.
        /// </summary>
        [JsonProperty("int_verification")]
        public int? RowId { get; set; }
        [JsonProperty("str_type")]
        public string Type { get; set; }
        [JsonProperty("str_source_no")]
        public string SourceNumber { get; set; }
        [JsonProperty("str_info")]
        public string Info { get; set; }
        /// <summary>
        /// Sum is a non-nullable decimal, so a missing amount reads as 0.
        /// </summary>
        [JsonProperty("dec_sum")]
        public decimal Sum { get; set; }
        /// <summary>
        /// These two keep the JSON key as the property name.
        /// </summary>
        [JsonProperty("str_account_number")]
        public string str_account_number { get; set; }
        [JsonProperty("str_verification")]
        public string str_verification { get; set; }
        /// <summary>
        /// Eventuellt parsa till date-string, BC-appen använder bara datumdelen
        /// </summary>
        [JsonProperty("time_date")]
        public DateTime? Date { get; set; }
        /// <summary>
        /// Despite the int_ prefix, the profit centre is read as a string.
        /// </summary>
        [JsonProperty("int_profitcentre")]
        public string ProfitCentre { get; set; }
        [JsonProperty("str_project")]
        public string Project { get; set; }
        /// <summary>
        /// Dimension3 through Dimension8 map to str_dim3 through str_dim8, one to one.
        /// </summary>
        [JsonProperty("str_dim3")]
        public string Dimension3 { get; set; }
        [JsonProperty("str_dim4")]
        public string Dimension4 { get; set; }
        [JsonProperty("str_dim5")]
        public string Dimension5 { get; set; }
        [JsonProperty("str_dim6")]
        public string Dimension6 { get; set; }
        [JsonProperty("str_dim7")]
        public string Dimension7 { get; set; }
        [JsonProperty("str_dim8")]
        public string Dimension8 { get; set; }
        /// <summary>
        /// Both are non-nullable, so a missing timestamp reads as DateTime.MinValue and a missing
        /// guid_id reads as Guid.Empty.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
