/*
 * Models a customer credit note as JSON data: header fields, amounts in base and document
 * currency, nested reference objects, tax details and the credit note lines. Every member already
 * carries its JSON key name, so Newtonsoft binds each one without attributes. Each money figure
 * comes as a pair: a plain value and an InCurrency value. Nested objects and arrays stay null when
 * their key is absent from the JSON.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;

    public class CustomerCreditNote {
        public decimal exchangeRate { get; set; }
        /// <summary>
        /// attachments is typed object, so each element becomes whatever Newtonsoft produces for an
        /// untyped value, such as a JObject for a JSON object, rather than a model class.
        /// </summary>
        public object[] attachments { get; set; }
        public Customer customer { get; set; }
        public string documentType { get; set; }
        public string referenceNumber { get; set; }
        public string postPeriod { get; set; }
        public string financialPeriod { get; set; }
        /// <summary>
        /// Dates are non-nullable. A missing key leaves DateTime.MinValue, and under default
        /// Newtonsoft settings a JSON null here makes deserialization fail.
        /// </summary>
        public DateTime documentDate { get; set; }
        public string status { get; set; }
        public string currencyId { get; set; }
        public decimal amount { get; set; }
        public decimal amountInCurrency { get; set; }
        public decimal balance { get; set; }
        public decimal balanceInCurrency { get; set; }
        public decimal cashDiscount { get; set; }
        public decimal cashDiscountInCurrency { get; set; }
        public DateTime documentDueDate { get; set; }
        public Paymentmethod paymentMethod { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public DateTime createdDateTime { get; set; }
        public string note { get; set; }
        public float vatTotal { get; set; }
        public float vatTotalInCurrency { get; set; }
        public float roundingDiff { get; set; }

        public Customervatzone customerVatZone { get; set; }

        public TaxDetail[] taxDetails { get; set; }
        /// <summary>
        /// The line array is keyed lines here, while CustomerInvoice names its array invoiceLines.
        /// </summary>
        public CustomerCreditNoteLine[] lines { get; set; }
        public Location location { get; set; }
        public Branchnumber branchNumber { get; set; }
        public string cashAccount { get; set; }
        public bool sendToAutoInvoice { get; set; }
        public Project project { get; set; }
        public Account account { get; set; }
        public SubAccount subaccount { get; set; }
        /// <summary>
        /// Boolean flags read as false when their key is missing, so absence cannot be told apart
        /// from an explicit false.
        /// </summary>
        public bool hold { get; set; }
        public decimal discountTotal { get; set; }
        public decimal discountTotalInCurrency { get; set; }
        public decimal detailTotal { get; set; }
        public decimal detailTotalInCurrency { get; set; }
        public decimal vatTaxableTotal { get; set; }
        public decimal vatTaxableTotalInCurrency { get; set; }
        public decimal vatExemptTotal { get; set; }
        public decimal vatExemptTotalInCurrency { get; set; }
        public string paymentReference { get; set; }
        public bool dontPrint { get; set; }
        public bool dontEmail { get; set; }
        public Metadata metadata { get; set; }
        }
}
