/*
 * Models the customer record sent to the Visma.net API. Every property has a JsonProperty
 * attribute, so Newtonsoft.Json writes the PascalCase C# names under the camelCase names given in
 * those attributes. Most fields are nullable Value<T>, so unset ones stay null. The address,
 * contact, e-invoice, direct debit and attribute members reuse types declared elsewhere in the
 * namespace.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class CustomerRequest
    {
        [JsonProperty("number")]
        public Value<string>? Number { get; set; }

        [JsonProperty("name")]
        public Value<string>? Name { get; set; }

        [JsonProperty("status")]
        public Value<string>? Status { get; set; }

        [JsonProperty("accountReference")]
        public Value<string>? AccountReference { get; set; }

        [JsonProperty("parentRecordNumber")]
        public Value<string>? ParentRecordNumber { get; set; }

        [JsonProperty("currencyId")]
        public Value<string>? CurrencyId { get; set; }

        [JsonProperty("creditLimit")]
        public Value<decimal>? CreditLimit { get; set; }

        [JsonProperty("creditDaysPastDue")]
        public Value<int>? CreditDaysPastDue { get; set; }

        /// <summary>
        /// OverrideWithClassValues is a plain bool, not a Value&lt;T&gt;, so it always has a value
        /// and is false unless it is set.
        /// </summary>
        [JsonProperty("overrideWithClassValues")]
        public bool OverrideWithClassValues { get; set; }

        [JsonProperty("customerClassId")]
        public Value<string>? CustomerClassId { get; set; }

        [JsonProperty("creditTermsId")]
        public Value<string>? CreditTermsId { get; set; }

        /// <summary>
        /// The boolean flags from here to InvoiceToDefaultLocation, and OverrideNumberSeries at the
        /// end, are declared as Value&lt;bool&gt; without the nullable marker, unlike the other
        /// wrapped fields in this class.
        /// </summary>
        [JsonProperty("printInvoices")]
        public Value<bool> PrintInvoices { get; set; }

        [JsonProperty("acceptAutoInvoices")]
        public Value<bool> AcceptAutoInvoices { get; set; }

        [JsonProperty("sendInvoicesByEmail")]
        public Value<bool> SendInvoicesByEmail { get; set; }

        [JsonProperty("printStatements")]
        public Value<bool> PrintStatements { get; set; }

        [JsonProperty("sendStatementsByEmail")]
        public Value<bool> SendStatementsByEmail { get; set; }

        [JsonProperty("printMultiCurrencyStatements")]
        public Value<bool> PrintMultiCurrencyStatements { get; set; }

        [JsonProperty("invoiceToDefaultLocation")]
        public Value<bool> InvoiceToDefaultLocation { get; set; }

        [JsonProperty("vatRegistrationId")]
        public Value<string>? VatRegistrationId { get; set; }

        [JsonProperty("corporateId")]
        public Value<string>? CorporateId { get; set; }

        [JsonProperty("vatZoneId")]
        public Value<string>? VatZoneId { get; set; }

        [JsonProperty("gln")]
        public Value<string>? Gln { get; set; }

        [JsonProperty("note")]
        public Value<string>? Note { get; set; }

        /// <summary>
        /// mainAddress, invoiceAddress and deliveryAddress share the Address type, and the three
        /// contact fields share Contact. Each of these six fields is wrapped in Value&lt;T&gt;.
        /// </summary>
        [JsonProperty("mainAddress")]
        public Value<Address>? MainAddress { get; set; }

        [JsonProperty("mainContact")]
        public Value<Contact>? MainContact { get; set; }

        [JsonProperty("creditVerification")]
        public Value<string>? CreditVerification { get; set; }

        [JsonProperty("invoiceAddress")]
        public Value<Address>? InvoiceAddress { get; set; }

        [JsonProperty("invoiceContact")]
        public Value<Contact>? InvoiceContact { get; set; }

        [JsonProperty("statementType")]
        public Value<string>? StatementType { get; set; }

        [JsonProperty("deliveryAddress")]
        public Value<Address>? DeliveryAddress { get; set; }

        [JsonProperty("deliveryContact")]
        public Value<Contact>? DeliveryContact { get; set; }

        [JsonProperty("priceClassId")]
        public Value<string>? PriceClassId { get; set; }

        [JsonProperty("eInvoiceContract")]
        public Value<EInvoiceContract>? EInvoiceContract { get; set; }

        /// <summary>
        /// DirectDebitLines and AttributeLines are bare arrays rather than Value&lt;T&gt; wrappers.
        /// </summary>
        [JsonProperty("directDebitLines")]
        public DirectDebitLine[] DirectDebitLines { get; set; }

        [JsonProperty("attributeLines")]
        public AttributeLine[] AttributeLines { get; set; }

        [JsonProperty("overrideNumberSeries")]
        public Value<bool> OverrideNumberSeries { get; set; }
    }
}
