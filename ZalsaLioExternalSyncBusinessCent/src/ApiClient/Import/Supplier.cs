using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Leverantörer
    /// </summary>
    public class Supplier
    {
        /// <summary>
        /// Has no JsonProperty attribute, so it binds by its own name, which Newtonsoft matches
        /// case-insensitively when reading.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Kortnamn (primär nyckel)	
        /// </summary>
        [JsonProperty("str_number")]
        public string Number { get; set; }

        /// <summary>
        /// Org nr / Pers nr
        /// </summary>
        [JsonProperty("str_organisation_number")]
        public string OrganisationNumber { get; set; }

        /// <summary>
        /// Bankgiro
        /// </summary>
        [JsonProperty("str_bgiro")]
        public string Bankgiro { get; set; }

        /// <summary>
        /// Plusgiro
        /// </summary>
        [JsonProperty("str_pgiro")]
        public string Plusgiro { get; set; }

        /// <summary>
        /// Är exportfält (för att kunna läsa fälten oavsett nummerserie)
        /// </summary>
        [JsonProperty("SystemID")]
        public string SystemId { get; set; }

        /// <summary>
        /// Telefon
        /// </summary>
        [JsonProperty("str_telephone")]
        public string Telephone { get; set; }

        /// <summary>
        /// Namn
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Plain text, taken as the ERP sends it with no check of format.
        /// </summary>
        [JsonProperty("str_our_customer_number")]
        public string OurCustomerNumber { get; set; }

        /// <summary>
        /// Utdelningsadress
        /// </summary>
        [JsonProperty("str_mailing_address")]
        public string MailingAddress { get; set; }

        /// <summary>
        /// Postnr
        /// </summary>
        [JsonProperty("str_zipcode")]
        public string ZipCode { get; set; }

        /// <summary>
        /// Postort
        /// </summary>
        [JsonProperty("str_city")]
        public string City { get; set; }

        /// <summary>
        /// Ev. c/o adress
        /// </summary>
        [JsonProperty("str_mailing_address2")]
        public string MailingAddress2 { get; set; }

        /// <summary>
        /// Hemsida
        /// </summary>
        [JsonProperty("str_www")]
        public string Web { get; set; }

        /// <summary>
        /// E-post
        /// </summary>
        [JsonProperty("str_email")]
        public string Email { get; set; }

        /// <summary>
        /// Inaktiv
        /// </summary>
        [JsonProperty("int_inactive")]
        public bool Inactive { get; set; }

        /// <summary>
        /// Kept as free text next to the code below; neither is parsed or checked here.
        /// </summary>
        [JsonProperty("str_termsofpayment")]
        public string TermsOfPayment { get; set; }

        [JsonProperty("str_code_of_terms_of_payment")]
        public string CodeOfTermsOfPayment { get; set; }

        /// <summary>
        /// Not nullable, so a JSON null here fails deserialization and a missing key leaves
        /// DateTime.MinValue.
        /// </summary>
        [JsonProperty("time_modified")]
        public DateTime time_modified { get; set; }

        [JsonProperty("str_preacct")]
        public string PreAccount { get; set; }

        /// <summary>
        /// Typed Guid while SystemId above stays a string, so text that is not a valid Guid fails
        /// deserialization here but not there.
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
