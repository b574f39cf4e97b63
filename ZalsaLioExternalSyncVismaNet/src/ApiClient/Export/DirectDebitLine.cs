/*
 * One direct debit entry for export, with string fields wrapped as nullable Value<string> and two
 * flags held as non-nullable Value<bool>.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public struct DirectDebitLine
    {
        [JsonProperty("operation")]
        public Value<string>? Operation { get; set; }

        [JsonProperty("id")]
        public Value<string>? Id { get; set; }

        [JsonProperty("bankAccountId")]
        public Value<string>? BankAccountId { get; set; }

        [JsonProperty("mandateId")]
        public Value<string>? MandateId { get; set; }

        /// <summary>
        /// IsActive and CreatePayments cannot be null, so an unset instance still writes both flags
        /// as objects holding false.
        /// </summary>
        [JsonProperty("isActive")]
        public Value<bool> IsActive { get; set; }

        [JsonProperty("createPayments")]
        public Value<bool> CreatePayments { get; set; }
    }
}
