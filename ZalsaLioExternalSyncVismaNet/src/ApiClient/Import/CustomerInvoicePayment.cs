/*
 * Models a customer payment: header data, payment and balance amounts, the documents it applies to
 * in paymentLines, the orders in ordersToApply, and financialDetails. The class is declared
 * IHasMetadata. Only Metadata has an attribute, because every other member already uses its JSON
 * key name.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class CustomerInvoicePayment : IHasMetadata {
        public string type { get; set; }
        public string refNbr { get; set; }
        public string status { get; set; }
        public bool hold { get; set; }
        /// <summary>
        /// applicationDate and lastModifiedDateTime are non-nullable, so missing keys leave
        /// DateTime.MinValue.
        /// </summary>
        public DateTime applicationDate { get; set; }
        public string applicationPeriod { get; set; }
        public string paymentRef { get; set; }
        public Customer customer { get; set; }
        public Location location { get; set; }
        public Paymentmethod paymentMethod { get; set; }
        public string cashAccount { get; set; }
        /// <summary>
        /// The currency is a plain code string here, not a nested object.
        /// </summary>
        public string currency { get; set; }
        public decimal paymentAmount { get; set; }
        public string invoiceText { get; set; }
        /// <summary>
        /// The applied, available, write-off and charge amounts are decimals that read as 0 when
        /// absent, so a zero value does not show whether the key was sent.
        /// </summary>
        public decimal appliedToDocuments { get; set; }
        public decimal appliedToOrders { get; set; }
        public decimal availableBalance { get; set; }
        public decimal writeOffAmount { get; set; }
        public decimal financeCharges { get; set; }
        public decimal deductedCharges { get; set; }
        public string branch { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        /// <summary>
        /// Each entry applies part of this payment to one document; the array stays null when the
        /// key is missing.
        /// </summary>
        public CustomerInvoicePaymentLine[] paymentLines { get; set; }
        public OrdersToApply[] ordersToApply { get; set; }
        public Financialdetails financialDetails { get; set; }
        public decimal paymentAmountInCurrency { get; set; }
        public decimal availableBalanceInCurrency { get; set; }
        /// <summary>
        /// errorInfo is bound as a string and not inspected by this class.
        /// </summary>
        public string errorInfo { get; set; }

        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}
