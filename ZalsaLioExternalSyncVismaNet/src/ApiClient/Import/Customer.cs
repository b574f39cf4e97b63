/*
 * Maps a customer record from JSON, binding each property to its camel-case field through
 * JsonProperty. Nested objects hold addresses, contacts, class, terms, VAT zone, location and
 * price class, each in its own type. Implementing IHasMetadata lets VismaNetApiClient.List read
 * Metadata.TotalCount from the first customer it receives and keep requesting pages until that
 * many customers have been collected.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Customer : IHasMetadata
    {
        [JsonProperty("internalId")]
        public int InternalId { get; set; }

        [JsonProperty("number")]
        public string Number { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Status is plain text, not an enum, so whatever value the API sends is kept unchanged.
        /// </summary>
        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("mainAddress")]
        public MainAddress MainAddress { get; set; }

        [JsonProperty("mainContact")]
        public MainContact MainContact { get; set; }

        [JsonProperty("customerClass")]
        public Customerclass CustomerClass { get; set; }

        [JsonProperty("creditTerms")]
        public CreditTerms CreditTerms { get; set; }

        [JsonProperty("currencyId")]
        public string CurrencyId { get; set; }

        [JsonProperty("creditVerification")]
        public string CreditVerification { get; set; }

        /// <summary>
        /// CreditLimit is a double, unlike the decimal amounts in Application, so its values are
        /// subject to binary floating-point rounding.
        /// </summary>
        [JsonProperty("creditLimit")]
        public double CreditLimit { get; set; }

        [JsonProperty("creditDaysPastDue")]
        public int CreditDaysPastDue { get; set; }

        [JsonProperty("invoiceAddress")]
        public Invoiceaddress InvoiceAddress { get; set; }

        [JsonProperty("invoiceContact")]
        public Invoicecontact InvoiceContact { get; set; }

        [JsonProperty("printInvoices")]
        public bool PrintInvoices { get; set; }

        [JsonProperty("acceptAutoInvoices")]
        public bool AcceptAutoInvoices { get; set; }

        [JsonProperty("sendInvoicesByEmail")]
        public bool SendInvoicesByEmail { get; set; }

        [JsonProperty("printStatements")]
        public bool PrintStatements { get; set; }

        [JsonProperty("sendStatementsByEmail")]
        public bool SendStatementsByEmail { get; set; }

        [JsonProperty("printMultiCurrencyStatements")]
        public bool PrintMultiCurrencyStatements { get; set; }

        [JsonProperty("statementType")]
        public string StatementType { get; set; }

        [JsonProperty("deliveryAddress")]
        public Deliveryaddress DeliveryAddress { get; set; }

        [JsonProperty("deliveryContact")]
        public Deliverycontact DeliveryContact { get; set; }

        [JsonProperty("vatZone")]
        public VatZone VatZone { get; set; }

        [JsonProperty("location")]
        public Location Location { get; set; }

        /// <summary>
        /// Attributes stays null when the JSON has no attributes field, so callers need a null
        /// check before iterating.
        /// </summary>
        [JsonProperty("attributes")]
        public CustomerAttribute[] Attributes { get; set; }

        /// <summary>
        /// Both timestamps are non-nullable, so an absent value becomes DateTime.MinValue.
        /// </summary>
        [JsonProperty("lastModifiedDateTime")]
        public DateTime LastModifiedDateTime { get; set; }

        [JsonProperty("createdDateTime")]
        public DateTime CreatedDateTime { get; set; }

        [JsonProperty("invoiceToDefaultLocation")]
        public bool InvoiceToDefaultLocation { get; set; }

        /// <summary>
        /// Untyped: Json.NET fills each element with whatever object it builds, a JObject for a
        /// JSON object.
        /// </summary>
        [JsonProperty("paymentMethods")]
        public object[] PaymentMethods { get; set; }

        [JsonProperty("defaultPaymentMethodId")]
        public string DefaultPaymentMethodId { get; set; }

        /// <summary>
        /// List reads TotalCount from this once, on the first item of the first page.
        /// </summary>
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }

        [JsonProperty("vatRegistrationId")]
        public string VatRegistrationId { get; set; }

        [JsonProperty("corporateId")]
        public string CorporateId { get; set; }

        /// <summary>
        /// The JSON field gln appears here as ElectronicReference and is written back as gln when
        /// serialized.
        /// </summary>
        [JsonProperty("gln")]
        public string ElectronicReference { get; set; }

        [JsonProperty("priceClass")]
        public PriceClass PriceClass { get; set; }
    }
}
