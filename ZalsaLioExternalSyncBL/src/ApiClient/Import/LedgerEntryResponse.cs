/*
 * Holds one subledger row, meaning the account, amount and cost dimensions of a posting, as read
 * from the API's JSON. InvoiceResponse and SupplierInvoiceResponse both nest lists of it.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class LedgerEntryResponse
    {
        [JsonProperty("accountId")]
        public string AccountId { get; set; }
        [JsonProperty("amount")]
        public decimal Amount { get; set; }
        [JsonProperty("costBearerId")]
        public string CostBearerId { get; set; }
        [JsonProperty("costCenterId")]
        public string CostCenterId { get; set; }
        [JsonProperty("date")]
        public string Date { get; set; }
        [JsonProperty("projectId")]
        public string ProjectId { get; set; }
        /// <summary>
        /// Nullable, so rows without a quantity keep null, and OriginId below works the same way.
        /// </summary>
        [JsonProperty("quantity")]
        public decimal? Quantity { get; set; }
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("entityId")]
        public string EntityId { get; set; }
        [JsonProperty("accountName")]
        public string AccountName { get; set; }
        /// <summary>
        /// Id and Line are plain ints and read as 0 when the key is absent.
        /// </summary>
        [JsonProperty("id")]
        public int Id { get; set; }
        [JsonProperty("line")]
        public int Line { get; set; }
        [JsonProperty("origin")]
        public string Origin { get; set; }
        [JsonProperty("originId")]
        public int? OriginId { get; set; }
    }
}
