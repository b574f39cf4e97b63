/*
 * Maps a supplier record read from the Visma.net API onto an object for Newtonsoft.Json, with an
 * explicit JsonProperty name on every property. Nested address, contact, class, terms, payment,
 * location, VAT zone and account values use types declared elsewhere in the namespace. Supplier
 * implements IHasMetadata and exposes the response metadata through Metadata.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Supplier : IHasMetadata
    {
        [JsonProperty("internalId")]
        public int InternalId { get; set; }
        /// <summary>
        /// The JSON field corporateId is read into OrganizationNumber, so there is no property
        /// named CorporateId on this type.
        /// </summary>
        [JsonProperty("corporateId")]
        public string OrganizationNumber { get; set; }
        [JsonProperty("number")]
        public string Number { get; set; }
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("status")]
        public string Status { get; set; }
        [JsonProperty("mainAddress")]
        public MainAddress MainAddress { get; set; }
        [JsonProperty("mainContact")]
        public MainContact MainContact { get; set; }
        [JsonProperty("accountReference")]
        public string AccountReference { get; set; }
        [JsonProperty("parentRecord")]
        public Parentrecord ParentRecord { get; set; }
        [JsonProperty("supplierClass")]
        public Supplierclass SupplierClass { get; set; }
        [JsonProperty("creditTerms")]
        public CreditTerms CreditTerms { get; set; }
        [JsonProperty("documentLanguage")]
        public string DocumentLanguage { get; set; }
        [JsonProperty("currencyId")]
        public string CurrencyId { get; set; }
        [JsonProperty("remitAddress")]
        public Remitaddress RemitAddress { get; set; }
        [JsonProperty("remitContact")]
        public Remitcontact RemitContact { get; set; }
        [JsonProperty("paymentMethod")]
        public Paymentmethod PaymentMethod { get; set; }
        [JsonProperty("cashAccount")]
        public string CashAccount { get; set; }
        [JsonProperty("chargeBearer")]
        public string ChargeBearer { get; set; }
        [JsonProperty("accountUsedForPayment")]
        public string AccountUsedForPayment { get; set; }
        [JsonProperty("paymentBy")]
        public string PaymentBy { get; set; }
        /// <summary>
        /// PaymentLeadTime, PaySeparately, RetainageApply and RetainagePercent are value types.
        /// When the response omits them, they keep 0 or false rather than null.
        /// </summary>
        [JsonProperty("paymentLeadTime")]
        public int PaymentLeadTime { get; set; }
        [JsonProperty("paymentRefDisplayMask")]
        public string PaymentRefDisplayMask { get; set; }
        [JsonProperty("paySeparately")]
        public bool PaySeparately { get; set; }
        [JsonProperty("supplierAddress")]
        public Supplieraddress SupplierAddress { get; set; }
        [JsonProperty("supplierContact")]
        public Suppliercontact SupplierContact { get; set; }
        [JsonProperty("location")]
        public Location Location { get; set; }
        [JsonProperty("vatRegistrationId")]
        public string VatRegistrationId { get; set; }
        [JsonProperty("vatZone")]
        public VatZone VatZone { get; set; }
        [JsonProperty("glAccounts")]
        public Glaccounts GlAccounts { get; set; }
        [JsonProperty("attributes")]
        public Attribute[] Attributes { get; set; }

        /// <summary>
        /// A missing lastModifiedDateTime leaves DateTime.MinValue, because the property is a
        /// non-nullable DateTime.
        /// </summary>
        [JsonProperty("lastModifiedDateTime")]
        public DateTime LastModifiedDateTime { get; set; }

        [JsonProperty("supplierPaymentMethodDetails")]
        public SupplierPaymentMethodDetail[] SupplierPaymentMethodDetails { get; set; }

        [JsonProperty("retainageApply")]
        public bool RetainageApply { get; set; }

        /// <summary>
        /// retainageCashAccountID and retainagePct are read into RetainageCashAccountId and
        /// RetainagePercent. The attributes keep the exact JSON spelling, so renaming the C#
        /// properties does not change what is read.
        /// </summary>
        [JsonProperty("retainageCashAccountID")]
        public string RetainageCashAccountId { get; set; }

        [JsonProperty("retainagePct")]
        public decimal RetainagePercent { get; set; }

        [JsonProperty("note")]
        public string Note { get; set; }

        /// <summary>
        /// ErrorInfo is an ordinary string read from the response, and this type does nothing
        /// further with it.
        /// </summary>
        [JsonProperty("errorInfo")]
        public string ErrorInfo { get; set; }

        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }
}
