using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    /// <summary>
    /// Supplier record read from the accounting system. Several keys differ from CustomerResponse
    /// for similar data: "organisationId" vs "organisationNumber", "vatNr" vs "vatNumber",
    /// "zipCode" vs "zip", and address1 and address2 where CustomerResponse has street. Code shared
    /// between the two shapes has to map each name. The Zipcode property is spelled with a
    /// lower-case c, and the attribute, not the property name, sets the key. Closed reads as false
    /// when absent, and a JSON null on VatCode makes Json.NET throw.
    /// </summary>
    public class SupplierResponse
    {
        /// <summary>
        /// Address line 1
        /// </summary>
        [JsonProperty("address1")]
        public string Address1 { get; set; }

        /// <summary>
        /// Address line 2
        /// </summary>
        [JsonProperty("address2")]
        public string Address2 { get; set; }

        /// <summary>
        /// Bankgiro
        /// </summary>
        [JsonProperty("bg")]
        public string Bg { get; set; }

        /// <summary>
        /// Category of the supplier
        /// </summary>
        [JsonProperty("category")]
        public string Category { get; set; }

        /// <summary>
        /// City
        /// </summary>
        [JsonProperty("city")]
        public string City { get; set; }

        /// <summary>
        /// Closed status of the supplier
        /// </summary>
        [JsonProperty("closed")]
        public bool Closed { get; set; }

        /// <summary>
        /// Comment for the supplier
        /// </summary>
        [JsonProperty("comment")]
        public string Comment { get; set; }

        /// <summary>
        /// Cost account
        /// </summary>
        [JsonProperty("costAccount")]
        public string CostAccount { get; set; }

        /// <summary>
        /// Country SE, DE, etc.
        /// </summary>
        [JsonProperty("country")]
        public string Country { get; set; }

        /// <summary>
        /// Currency SEK, DEM, CHF, etc.
        /// </summary>
        [JsonProperty("currency")]
        public string Currency { get; set; }

        /// <summary>
        /// DefaultOCR
        /// </summary>
        [JsonProperty("defaultOcr")]
        public string DefaultOcr { get; set; }

        /// <summary>
        /// Email
        /// </summary>
        [JsonProperty("email")]
        public string Email { get; set; }

        /// <summary>
        /// Fax
        /// </summary>
        [JsonProperty("fax")]
        public string Fax { get; set; }

        /// <summary>
        /// Id of the supplier
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Name of the supplier
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Organization number of the supplier
        /// </summary>
        [JsonProperty("organisationId")]
        public string OrganisationId { get; set; }

        /// <summary>
        /// payment terms
        /// </summary>
        [JsonProperty("paymentTerms")]
        public string PaymentTerms { get; set; }

        /// <summary>
        /// Plusgiro
        /// </summary>
        [JsonProperty("pg")]
        public string Pg { get; set; }

        /// <summary>
        /// Phone number
        /// </summary>
        [JsonProperty("phone")]
        public string Phone { get; set; }

        /// <summary>
        /// receivable account
        /// </summary>
        [JsonProperty("receivableAccount")]
        public string ReceivableAccount { get; set; }

        /// <summary>
        /// VAT code
        /// </summary>
        [JsonProperty("vatCode")]
        public int VatCode { get; set; }

        /// <summary>
        /// VAT number
        /// </summary>
        [JsonProperty("vatNr")]
        public string VatNr { get; set; }

        /// <summary>
        /// Web address
        /// </summary>
        [JsonProperty("web")]
        public string Web { get; set; }

        /// <summary>
        /// Your Reference
        /// </summary>
        [JsonProperty("yourReference")]
        public string YourReference { get; set; }

        /// <summary>
        /// Zip Code
        /// </summary>
        [JsonProperty("zipCode")]
        public string Zipcode { get; set; }
    }
}
