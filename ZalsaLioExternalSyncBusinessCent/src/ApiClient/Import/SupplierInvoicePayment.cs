/*
 * Holds one supplier invoice payment from the Business Central API: amount, document number,
 * payment date, entry number and modification stamp.
 */
using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class SupplierInvoicePayment
    {
        public string odataetag { get; set; }

        /// <summary>
        /// Nullable, so an absent or null entryNo stays null instead of 0.
        /// </summary>
        [JsonProperty("entryNo")] public int? EntryNumber { get; set; }

        [JsonProperty("dec_sum")] public decimal Sum { get; set; }

        [JsonProperty("int_documentno")] public string DocumentNo { get; set; }

        [JsonProperty("time_payment_date")] public DateTime PaymentDate { get; set; }

        [JsonProperty("systemModifiedAt")] public DateTime systemModifiedAt { get; set; }
        [JsonProperty("guid_id")] public Guid Guid { get; set; }
    }
}
