/*
 * Holds one payment as read from the API's JSON and is nested in
 * SupplierInvoiceResponse.AssociatedPayments. The Newtonsoft using sits inside the namespace, so
 * it applies only within this block.
 */
namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    using Newtonsoft.Json;

    public class PaymentResponse
    {
        [JsonProperty("accountId")]
        public string AccountId { get; set; }

        [JsonProperty("amountInLocalCurrency")]
        public decimal AmountInLocalCurrency { get; set; }

        [JsonProperty("amountInOriginalCurrency")]
        public decimal AmountInOriginalCurrency { get; set; }

        [JsonProperty("journalEntryDate")]
        public string JournalEntryDate { get; set; }

        [JsonProperty("journalEntryId")]
        public int JournalEntryId { get; set; }

        [JsonProperty("journalId")]
        public string JournalId { get; set; }
        
        /// <summary>
        /// The payment date stays the raw string the API sends, while only the amounts and ids are
        /// typed.
        /// </summary>
        [JsonProperty("paymentDate")]
        public string PaymentDate { get; set; }

        [JsonProperty("preliminary")]
        public bool Preliminary { get; set; }

        [JsonProperty("registeredByUser")]
        public string RegisteredByUser { get; set; }
    }
}
