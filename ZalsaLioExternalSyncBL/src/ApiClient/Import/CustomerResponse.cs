/*
 * Holds one customer record as read from the external API's JSON, with each property bound to its
 * key through the JsonProperty name for Newtonsoft.Json. It carries data only and has no behavior.
 * A key missing from the payload leaves a string null and a value type at its default, so a
 * customer with no "closed" key reads as open and one with no "vatCode" reads as 0.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class CustomerResponse
    {
        [JsonProperty("bg")]
        public string Bg { get; set; }
        [JsonProperty("box")]
        public string Box { get; set; }
        [JsonProperty("category")]
        public string Category { get; set; }
        [JsonProperty("city")]
        public string City { get; set; }
        /// <summary>
        /// Non-nullable, so an absent key gives false, and under default settings a JSON null here
        /// makes Newtonsoft throw.
        /// </summary>
        [JsonProperty("closed")]
        public bool Closed { get; set; }
        [JsonProperty("comment")]
        public string Comment { get; set; }
        [JsonProperty("country")]
        public string Country { get; set; }
        /// <summary>
        /// Nullable, so a missing limit stays null instead of reading as a limit of 0.
        /// </summary>
        [JsonProperty("creditLimit")]
        public decimal? CreditLimit { get; set; }
        [JsonProperty("currency")]
        public string Currency { get; set; }
        [JsonProperty("deliveryTerms")]
        public string DeliveryTerms { get; set; }
        [JsonProperty("email")]
        public string Email { get; set; }
        [JsonProperty("fax")]
        public string Fax { get; set; }
        [JsonProperty("gln")]
        public string Gln { get; set; }
        /// <summary>
        /// The identifier arrives as a string, not a number, so comparing it with numeric ids needs
        /// a conversion.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("interestInvoicingAllowed")]
        public bool InterestInvoicingAllowed { get; set; }
        [JsonProperty("invoiceBy")]
        public string InvoiceBy { get; set; }
        [JsonProperty("invoiceTo")]
        public string InvoiceTo { get; set; }
        [JsonProperty("mobile")]
        public string Mobile { get; set; }
        [JsonProperty("modeOfDelivery")]
        public string ModeOfDelivery { get; set; }
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("organisationNumber")]
        public string OrganisationNumber { get; set; }
        [JsonProperty("paymentTerms")]
        public string PaymentTerms { get; set; }
        [JsonProperty("pg")]
        public string Pg { get; set; }
        [JsonProperty("phone")]
        public string Phone { get; set; }
        /// <summary>
        /// An int, so an absent key yields 0, which cannot be told apart from an explicit price
        /// list 0.
        /// </summary>
        [JsonProperty("pricelist")]
        public int Pricelist { get; set; }
        [JsonProperty("receivableAccount")]
        public string ReceivableAccount { get; set; }
        /// <summary>
        /// Unlike Closed and InterestInvoicingAllowed, these two flags are nullable, so "not sent"
        /// stays distinct from false.
        /// </summary>
        [JsonProperty("remindersAllowed")]
        public bool? RemindersAllowed { get; set; }
        [JsonProperty("remindersFeeAllowed")]
        public bool? RemindersFeeAllowed { get; set; }
        [JsonProperty("responsiblePerson")]
        public string ResponsiblePerson { get; set; }
        [JsonProperty("salesAccount")]
        public string SalesAccount { get; set; }
        [JsonProperty("street")]
        public string Street { get; set; }
        [JsonProperty("vatCode")]
        public int VatCode { get; set; }
        [JsonProperty("vatNumber")]
        public string VatNumber { get; set; }
        [JsonProperty("web")]
        public string Web { get; set; }
        [JsonProperty("yourReference")]
        public string YourReference { get; set; }
        [JsonProperty("zip")]
        public string Zip { get; set; }
    }
}
