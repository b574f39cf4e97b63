using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Rekyl: Kundens Betalningar
    /// </summary>
    public class CustomerPayment
    {
        /// <summary>
        /// DocumentNo is nullable, but Sum, PaymentDate, systemModifiedAt and Guid are not, so a
        /// JSON null in any of those fails deserialization.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Belopp.
        /// </summary>
        [JsonProperty("dec_sum")]
        public decimal Sum { get; set; }

        /// <summary>
        /// Dokumentnr
        /// </summary>
        [JsonProperty("int_documentno")]
        public int? DocumentNo { get; set; }

        /// <summary>
        /// Betalningsdatum
        /// </summary>
        [JsonProperty("time_payment_date")]
        public DateTime PaymentDate { get; set; }

		/// <summary>
		/// När de senast ändrades.
		/// </summary>
		[JsonProperty("systemModifiedAt")]
		public DateTime systemModifiedAt { get; set; }

		/// <summary>
		/// Guid för betalningen, fältet som används för att avgöra unique.
		/// </summary>
		[JsonProperty("guid_id")]
		public Guid Guid { get; set; }
	}
}
