using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    /// <summary>
    /// Response DTO for supplier invoice from external API.
    /// </summary>
    public class SupplierInvoiceResponse
    {
        /// <summary>
        /// Gets or sets the amount in local currency.
        /// </summary>
        [JsonProperty("amountInLocalCurrency")]
        public decimal AmountInLocalCurrency { get; set; }

        /// <summary>
        /// Gets or sets the amount in original currency.
        /// </summary>
        [JsonProperty("amountInOriginalCurrency")]
        public decimal AmountInOriginalCurrency { get; set; }

        /// <summary>
        /// Gets or sets the amount paid in local currency.
        /// </summary>
        [JsonProperty("amountPaidInLocalCurrency")]
        public decimal AmountPaidInLocalCurrency { get; set; }

        /// <summary>
        /// Gets or sets the amount paid in original currency.
        /// </summary>
        [JsonProperty("amountPaidInOriginalCurrency")]
        public decimal AmountPaidInOriginalCurrency { get; set; }

        /// <summary>
        /// Gets or sets the attestation code.
        /// </summary>
        [JsonProperty("attestationCode")]
        public string AttestationCode { get; set; }

        /// <summary>
        /// Gets or sets the attestation journal entry date.
        /// </summary>
        [JsonProperty("attestationJournalEntryDate")]
        public string AttestationJournalEntryDate { get; set; }

        /// <summary>
        /// Gets or sets the attestation journal entry ID.
        /// </summary>
        [JsonProperty("attestationJournalEntryId")]
        public int AttestationJournalEntryId { get; set; }

        /// <summary>
        /// Gets or sets the attestation journal ID.
        /// </summary>
        [JsonProperty("attestationJournalId")]
        public string AttestationJournalId { get; set; }

        /// <summary>
        /// Gets or sets whether the invoice is attested.
        /// </summary>
        [JsonProperty("attested")]
        public bool Attested { get; set; }

        /// <summary>
        /// Gets or sets the comment.
        /// </summary>
        [JsonProperty("comment")]
        public string Comment { get; set; }

        /// <summary>
        /// Gets or sets the consecutive number.
        /// </summary>
        [JsonProperty("consecutiveNumber")]
        public int ConsecutiveNumber { get; set; }

        /// <summary>
        /// Gets or sets the currency.
        /// </summary>
        [JsonProperty("currency")]
        public string Currency { get; set; }

        /// <summary>
        /// Gets or sets the date of latest payment.
        /// </summary>
        [JsonProperty("dateOfLatestPayment")]
        public string DateOfLatestPayment { get; set; }

        /// <summary>
        /// Gets or sets the due date.
        /// </summary>
        [JsonProperty("dueDate")]
        public string DueDate { get; set; }

        /// <summary>
        /// Gets or sets the external invoice ID.
        /// </summary>
        [JsonProperty("externalInvoiceId")]
        public int? ExternalInvoiceId { get; set; }

        /// <summary>
        /// Gets or sets whether this is an external watch.
        /// </summary>
        [JsonProperty("externalWatch")]
        public bool ExternalWatch { get; set; }

        /// <summary>
        /// Gets or sets the invoice date.
        /// </summary>
        [JsonProperty("invoiceDate")]
        public string InvoiceDate { get; set; }

        /// <summary>
        /// Gets or sets the invoice number.
        /// </summary>
        [JsonProperty("invoiceNumber")]
        public string InvoiceNumber { get; set; }

        /// <summary>
        /// Gets or sets the journal entry date.
        /// </summary>
        [JsonProperty("journalEntryDate")]
        public string JournalEntryDate { get; set; }

        /// <summary>
        /// Gets or sets the journal entry ID.
        /// </summary>
        [JsonProperty("journalEntryId")]
        public int JournalEntryId { get; set; }

        /// <summary>
        /// Gets or sets the journal ID.
        /// </summary>
        [JsonProperty("journalId")]
        public string JournalId { get; set; }

        /// <summary>
        /// Gets or sets whether locked from payment.
        /// </summary>
        [JsonProperty("lockedFromPayment")]
        public bool LockedFromPayment { get; set; }

        /// <summary>
        /// Gets or sets the OCR number.
        /// </summary>
        [JsonProperty("ocr")]
        public string Ocr { get; set; }

        /// <summary>
        /// Gets or sets whether the invoice is paid.
        /// </summary>
        [JsonProperty("paid")]
        public bool Paid { get; set; }

        /// <summary>
        /// Gets or sets whether the invoice is preliminary.
        /// </summary>
        [JsonProperty("preliminary")]
        public bool Preliminary { get; set; }

        /// <summary>
        /// Gets or sets the registered by user.
        /// </summary>
        [JsonProperty("registeredByUser")]
        public string RegisteredByUser { get; set; }

        /// <summary>
        /// Gets or sets the supplier ID.
        /// </summary>
        [JsonProperty("supplierId")]
        public string SupplierId { get; set; }

        /// <summary>
        /// Gets or sets the supplier name.
        /// </summary>
        [JsonProperty("supplierName")]
        public string SupplierName { get; set; }

        /// <summary>
        /// Gets or sets the document IDs.
        /// </summary>
        [JsonProperty("documentIds")]
        public List<string> DocumentIds { get; set; }

        /// <summary>
        /// Gets or sets the associated payments.
        /// </summary>
        [JsonProperty("associatedPayments")]
        public List<PaymentResponse> AssociatedPayments { get; set; }

        /// <summary>
        /// Gets or sets the subledger entries.
        /// </summary>
        [JsonProperty("subLedgerEntries")]
        public IEnumerable<LedgerEntryResponse> SubLedgerEntries { get; set; }
    }
}
