using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    /// <summary>
    /// Request DTO for updating a customer in the external system
    /// </summary>
    public class CustomerRequest
    {
        /// <summary>
        /// Gets or sets the corporate number (organization number) of the customer
        /// </summary>
        [JsonProperty(PropertyName = "str_corporateno")]
        public string CorporateNumber { get; set; }

        /// <summary>
        /// Gets or sets the invoice name for the customer
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_name")]
        public string Assigner { get; set; }

        /// <summary>
        /// Gets or sets the primary address line 1 for invoicing
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_address1")]
        public string Address1 { get; set; }

        /// <summary>
        /// Gets or sets the primary address line 2 for invoicing
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_address2")]
        public string Address2 { get; set; }

        /// <summary>
        /// Gets or sets the post code for invoicing address
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_postcode")]
        public string PostCode { get; set; }

        /// <summary>
        /// Gets or sets the city for invoicing address
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_city")]
        public string City { get; set; }

        /// <summary>
        /// Gets or sets the phone number for invoicing
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_phone")]
        public string Phone { get; set; }

        /// <summary>
        /// Gets or sets the email address for invoicing
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_email")]
        public string Email { get; set; }

        /// <summary>
        /// Gets or sets the price list of the customer
        /// </summary>
        [JsonProperty(PropertyName = "str_pricelist")]
        public string PriceList { get; set; }

        /// <summary>
        /// Gets or sets the mobile number for invoicing
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_mobile")]
        public string Mobile { get; set; }

        /// <summary>
        /// Gets or sets the private customer (individual) flag
        /// </summary>
        [JsonProperty(PropertyName = "int_private_customer")]
        public int? PrivateCustomer { get; set; }

        /// <summary>
        /// Gets or sets the tax reduction description or property
        /// </summary>
        [JsonProperty(PropertyName = "str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        /// <summary>
        /// Gets or sets the tax reduction housing cooperative identity number
        /// </summary>
        [JsonProperty(PropertyName = "str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        /// <summary>
        /// Gets or sets the build service flag
        /// </summary>
        [JsonProperty(PropertyName = "int_buildservice")]
        public int? BuildService { get; set; }
    }
}
