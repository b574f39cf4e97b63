/*
 * Holds one customer invoice as read from the external API's JSON. Each field is bound through a
 * Newtonsoft.Json attribute written with its full namespace, because the file imports only the
 * wrapper DTOs and collections. It nests two kinds of child rows: payments typed as
 * GetPaymentResponseItem from the BlInfoApiWrapper library, and subledger rows typed as
 * LedgerEntryResponse from this namespace. Dates are kept as the raw strings the API sends, so any
 * parsing is left to the caller.
 */
using BlInfoApiWrapper.Dto;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class InvoiceResponse
    {
        /// <summary>
        /// All four amounts are non-nullable decimals, so a missing key reads as 0, and an invoice
        /// of 500 with no paid key looks wholly unpaid.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("amountInLocalCurrency")]
        public decimal AmountInLocalCurrency { get; set; }
        [Newtonsoft.Json.JsonProperty("amountInOriginalCurrency")]
        public decimal AmountInOriginalCurrency { get; set; }
        [Newtonsoft.Json.JsonProperty("amountPaidInLocalCurrency")]
        public decimal AmountPaidInLocalCurrency { get; set; }
        [Newtonsoft.Json.JsonProperty("amountPaidInOriginalCurrency")]
        public decimal AmountPaidInOriginalCurrency { get; set; }
        /// <summary>
        /// The list is null, not empty, when the key is absent, so callers that loop over it must
        /// check for null first.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("associatedCustomerPayments")]
        public List<GetPaymentResponseItem> AssociatedCustomerPayments { get; set; }
        [Newtonsoft.Json.JsonProperty("currency")]
        public string Currency { get; set; }
        [Newtonsoft.Json.JsonProperty("customerId")]
        public string CustomerId { get; set; }
        [Newtonsoft.Json.JsonProperty("customerName")]
        public string CustomerName { get; set; }
        [Newtonsoft.Json.JsonProperty("dateOfLatestPayment")]
        public string DateOfLatestPayment { get; set; }
        [Newtonsoft.Json.JsonProperty("documentIds")]
        public List<string> DocumentIds { get; set; }
        [Newtonsoft.Json.JsonProperty("dueDate")]
        public string DueDate { get; set; }
        /// <summary>
        /// Nullable, so an invoice without an external id keeps null rather than 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("externalInvoiceId")]
        public int? ExternalInvoiceId { get; set; }
        [Newtonsoft.Json.JsonProperty("invoiceDate")]
        public string InvoiceDate { get; set; }
        /// <summary>
        /// An int here, so a non-numeric invoice number in the payload makes deserialization fail.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("invoiceNumber")]
        public int InvoiceNumber { get; set; }
        [Newtonsoft.Json.JsonProperty("journalEntryDate")]
        public string JournalEntryDate { get; set; }
        [Newtonsoft.Json.JsonProperty("journalEntryId")]
        public int JournalEntryId { get; set; }
        [Newtonsoft.Json.JsonProperty("journalId")]
        public string JournalId { get; set; }
        [Newtonsoft.Json.JsonProperty("numberOfRemindersSent")]
        public int NumberOfRemindersSent { get; set; }
        [Newtonsoft.Json.JsonProperty("orderNumber")]
        public int OrderNumber { get; set; }
        [Newtonsoft.Json.JsonProperty("paid")]
        public bool Paid { get; set; }
        [Newtonsoft.Json.JsonProperty("paymentType")]
        public int PaymentType { get; set; }
        [Newtonsoft.Json.JsonProperty("preliminary")]
        public bool Preliminary { get; set; }
        [Newtonsoft.Json.JsonProperty("receivableAccount")]
        public string ReceivableAccount { get; set; }
        [Newtonsoft.Json.JsonProperty("registeredByUser")]
        public string RegisteredByUser { get; set; }
        [Newtonsoft.Json.JsonProperty("type")]
        public string Type { get; set; }
        [Newtonsoft.Json.JsonProperty("projectId")]
        public string ProjectId { get; set; }
        [Newtonsoft.Json.JsonProperty("subLedgerEntries")]
        public List<LedgerEntryResponse> SubLedgerEntries { get; set; }
    }
}
