/*
 * Json.NET target for a company profile. Contact, address and registration fields are strings, and
 * a nested VAT settings object is read from the "vatInfo" key. No field is validated or converted
 * beyond Json.NET's type mapping.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class CompanyResponse
    {
        [JsonProperty("auditor")]
        public string Auditor { get; set; }

        [JsonProperty("bg")]
        public string Bg { get; set; }

        [JsonProperty("box")]
        public string Box { get; set; }

        [JsonProperty("city")]
        public string City { get; set; }

        [JsonProperty("comment")]
        public string Comment { get; set; }

        [JsonProperty("country")]
        public string Country { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("fax")]
        public string Fax { get; set; }

        [JsonProperty("mobile")]
        public string Mobile { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// The property name differs from its JSON key "orgNumber"; renaming the property is
        /// harmless, but changing the attribute changes which key is read.
        /// </summary>
        [JsonProperty("orgNumber")]
        public string OrganisationNumber { get; set; }

        [JsonProperty("pg")]
        public string Pg { get; set; }

        [JsonProperty("phone")]
        public string Phone { get; set; }

        [JsonProperty("street")]
        public string Street { get; set; }

        [JsonProperty("web")]
        public string Web { get; set; }

        [JsonProperty("zip")]
        public string Zip { get; set; }

        /// <summary>
        /// Stays null when the response has no "vatInfo" object, so code reading its accounts must
        /// check for null first.
        /// </summary>
        [JsonProperty("vatInfo")]
        public VatResponse Vat { get; set; }

        /// <summary>
        /// Nested type holding the VAT account settings. All account numbers and percentages are
        /// strings, so a value such as "25" or "25.00" arrives unparsed and callers must convert it
        /// themselves.
        /// </summary>
        public class VatResponse
        {
            [JsonProperty("accountingVat")]
            public string AccountingVat { get; set; }

            [JsonProperty("importVat1Account")]
            public string ImportVat1Account { get; set; }

            [JsonProperty("importVat2Account")]
            public string ImportVat2Account { get; set; }

            [JsonProperty("importVat3Account")]
            public string ImportVat3Account { get; set; }

            [JsonProperty("inboundImportVatAccount")]
            public string InboundImportVatAccount { get; set; }

            [JsonProperty("inboundVatAccount")]
            public string InboundVatAccount { get; set; }

            [JsonProperty("reverseInboundVatAccount")]
            public string ReverseInboundVatAccount { get; set; }

            [JsonProperty("reverseVat1Account")]
            public string ReverseVat1Account { get; set; }

            [JsonProperty("reverseVat2Account")]
            public string ReverseVat2Account { get; set; }

            [JsonProperty("reverseVat3Account")]
            public string ReverseVat3Account { get; set; }

            [JsonProperty("roundingVatAccount")]
            public string RoundingVatAccount { get; set; }

            /// <summary>
            /// These numbered keys are spelled in lowercase, unlike the camelCase keys above them.
            /// </summary>
            [JsonProperty("vat1account")]
            public string Vat1Account { get; set; }

            [JsonProperty("vat1percentage")]
            public string Vat1Percentage { get; set; }

            [JsonProperty("vat2account")]
            public string Vat2Account { get; set; }

            [JsonProperty("vat2percentage")]
            public string Vat2Percentage { get; set; }

            [JsonProperty("vat3account")]
            public string Vat3Account { get; set; }

            [JsonProperty("vat3percentage")]
            public string Vat3Percentage { get; set; }

            /// <summary>
            /// Non-nullable, so a missing key reads as false and a JSON null makes deserialization
            /// fail.
            /// </summary>
            [JsonProperty("vatLess")]
            public bool VatLess { get; set; }
        }
    }
}
