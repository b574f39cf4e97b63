/*
 * Customer request body serialized by Newtonsoft.Json, with each property written under the
 * snake-style key named in its attribute. Renaming a C# property leaves the JSON unchanged, while
 * editing a key string changes the payload.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class CustomerRequest
    {
        [JsonProperty(PropertyName = "str_corporateno")]
        public string CorporateNumber { get; set; }

        /// <summary>
        /// Assigner is sent as str_invoice_name, so the property name and the key name differ.
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_name")]
        public string Assigner { get; set; }

        [JsonProperty(PropertyName = "str_invoice_address1")]
        public string Address1 { get; set; }

        [JsonProperty(PropertyName = "str_invoice_address2")]
        public string Address2 { get; set; }

        [JsonProperty(PropertyName = "str_invoice_postcode")]
        public string PostCode { get; set; }

        [JsonProperty(PropertyName = "str_invoice_city")]
        public string City { get; set; }

        [JsonProperty(PropertyName = "str_invoice_phone")]
        public string Phone { get; set; }

        [JsonProperty(PropertyName = "str_invoice_email")]
        public string Email { get; set; }

        [JsonProperty(PropertyName = "str_pricelist")]
        public string PriceList { get; set; }

        [JsonProperty(PropertyName = "str_invoice_mobile")]
        public string Mobile { get; set; }

        /// <summary>
        /// PrivateCustomer and BuildService are int?, so they stay null when not set, unlike the
        /// plain int Closed flag in CreateProjectRequest.
        /// </summary>
        [JsonProperty(PropertyName = "int_private_customer")]
        public int? PrivateCustomer { get; set; }

        [JsonProperty(PropertyName = "str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        [JsonProperty(PropertyName = "str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        [JsonProperty(PropertyName = "int_buildservice")]
        public int? BuildService { get; set; }
    }
}
