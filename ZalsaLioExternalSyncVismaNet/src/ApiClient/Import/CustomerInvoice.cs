/*
 * Models a customer invoice as exchanged as JSON through Newtonsoft. It holds dates, totals in
 * base and document currency, customer, address, contact and salesperson references, invoice
 * lines, tax details and applications. Most monetary and status members are PascalCase, each with
 * a JsonProperty naming its camelCase key; the others already use the key names. The class is
 * declared IHasMetadata, as are CustomerInvoicePayment, CustomerSalesPrice and Inventory, and it
 * exposes the metadata object as Metadata.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class CustomerInvoice : IHasMetadata {
        public CreditTerms creditTerms { get; set; }
        /// <summary>
        /// Dates here are non-nullable DateTime. A missing key gives DateTime.MinValue, so a "not
        /// set" check must compare against that value, not against null.
        /// </summary>
        public DateTime documentDueDate { get; set; }
        public DateTime cashDiscountDate { get; set; }
        public string externalReference { get; set; }
        public bool isRotRutDeductible { get; set; }

        /// <summary>
        /// Money values use decimal, so base-ten amounts such as 0.1 are kept exactly instead of
        /// being rounded as binary floats would be.
        /// </summary>
        [JsonProperty("exchangeRate")]
        public decimal ExchangeRate { get; set; }
        public DateTime dunningLetterDate { get; set; }
        public int dunningLetterLevel { get; set; }

        public bool sendToAutoInvoice { get; set; }

        [JsonProperty("roundingDiff")]
        public decimal RoundingDiff { get; set; }
        public DateTime startDate { get; set; }
        public DateTime endDate { get; set; }
        public Attachment[] attachments { get; set; }
        public string accountingCostRef { get; set; }
        public string originatorDocRef { get; set; }
        public string contractDocRef { get; set; }

        /// <summary>
        /// On read, Newtonsoft would match hold even without this attribute, because it falls back
        /// to a case-insensitive name match. The attribute fixes the key that is written.
        /// </summary>
        [JsonProperty("hold")]
        public bool Hold { get; set; }

        [JsonProperty("discountTotal")]
        public decimal DiscountTotal { get; set; }
        [JsonProperty("discountTotalInCurrency")]
        public decimal DiscountTotalInCurrency { get; set; }

        [JsonProperty("detailTotal")]
        public decimal DetailTotal { get; set; }
        [JsonProperty("detailTotalInCurrency")]
        public decimal DetailTotalInCurrency { get; set; }

        [JsonProperty("vatTaxableTotal")]
        public decimal VatTaxableTotal { get; set; }
        [JsonProperty("vatTaxableTotalInCurrency")]
        public decimal VatTaxableTotalInCurrency { get; set; }

        [JsonProperty("vatExemptTotal")]
        public decimal VatExemptTotal { get; set; }
        [JsonProperty("vatExemptTotalInCurrency")]
        public decimal VatExemptTotalInCurrency { get; set; }

        /// <summary>
        /// salesPersonID is an int that reads as 0 when absent; the salesPerson object further down
        /// is bound separately from the same JSON.
        /// </summary>
        public int salesPersonID { get; set; }
        public string salesPersonDescr { get; set; }
        public string paymentReference { get; set; }
        public bool dontPrint { get; set; }
        public bool dontEmail { get; set; }
        public string documentType { get; set; }
        public string referenceNumber { get; set; }
        public string postPeriod { get; set; }
        public string financialPeriod { get; set; }
        public string closedFinancialPeriod { get; set; }
        public DateTime documentDate { get; set; }
        public DateTime origInvoiceDate { get; set; }
        public string status { get; set; }
        public string currencyId { get; set; }

        /// <summary>
        /// amount and amountInCurrency form a pair, as do the balance, cash discount, VAT and total
        /// members, with one value in base currency and one in the document currency.
        /// </summary>
        [JsonProperty("amount")]
        public decimal Amount { get; set; }
        [JsonProperty("amountInCurrency")]
        public decimal AmountInCurrency { get; set; }

        [JsonProperty("balance")]
        public decimal Balance { get; set; }
        [JsonProperty("balanceInCurrency")]
        public decimal BalanceInCurrency { get; set; }

        [JsonProperty("cashDiscount")]
        public decimal CashDiscount { get; set; }

        [JsonProperty("cashDiscountInCurrency")]
        public decimal CashDiscountInCurrency { get; set; }
        public string customerRefNumber { get; set; }
        public string invoiceText { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public DateTime createdDateTime { get; set; }
        public string note { get; set; }

        [JsonProperty("vatTotal")]
        public decimal VatTotal { get; set; }
        [JsonProperty("vatTotalInCurrency")]
        public decimal VatTotalInCurrency { get; set; }

        public string cashAccount { get; set; }
        public string customerProject { get; set; }
        public TaxDetail[] taxDetails { get; set; }
        /// <summary>
        /// The invoice lines arrive under the key invoiceLines, while the credit note uses lines.
        /// </summary>
        public CustomerInvoiceLine[] invoiceLines { get; set; }
        public Customervatzone customerVatZone { get; set; }
        public Salesperson salesPerson { get; set; }
        public Invoiceaddress invoiceAddress { get; set; }
        public Invoicecontact invoiceContact { get; set; }
        /// <summary>
        /// applications stays null when the key is absent, not an empty array, so loops over it
        /// need a null check.
        /// </summary>
        public Application[] applications { get; set; }
        public Customer customer { get; set; }
        public Paymentmethod paymentMethod { get; set; }
        public Location location { get; set; }
        public Branchnumber branchNumber { get; set; }
        public Project project { get; set; }
        public Account account { get; set; }

        /// <summary>
        /// Unlike CustomerInvoiceLine, this property has no JsonProperty. Default serialization
        /// writes the key SubAccount, and reading still binds subaccount through the
        /// case-insensitive fallback.
        /// </summary>
        public SubAccount SubAccount { get; set; }
        /// <summary>
        /// errorInfo is a plain string bound like any other key; nothing in this class inspects it.
        /// </summary>
        public string errorInfo { get; set; }
        public Contact contact { get; set; }

        /// <summary>
        /// Carries the metadata object under the key metadata; the attribute keeps that key
        /// lowercase on write.
        /// </summary>
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}
