/*
 * Holds two small export payloads, an e-invoice contract pair and a payment method entry, both
 * using Value wrappers under explicit JSON names.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public struct EInvoiceContract
    {
        [JsonProperty("fInvoiceContractID")]
        public Value<string>? FInvoiceContractID { get; set; }

        [JsonProperty("fInvoiceIntermediatorID")]
        public Value<string>? FInvoiceIntermediatorID { get; set; }
    }

    public struct DefaultPaymentMethod
    {
        [JsonProperty("paymentMethodId")]
        public Value<string>? PaymentMethodId { get; set; }

        /// <summary>
        /// IsDefault is not nullable, so even when it is never set it is written as an object
        /// holding false.
        /// </summary>
        [JsonProperty("isDefault")]
        public Value<bool> IsDefault { get; set; }
    }   
}
