/*
 * Data shape for a customer record read from the external API's JSON. Json.NET binds each property
 * to the key named in its JsonProperty attribute, so a C# property can be renamed freely, but
 * changing an attribute string breaks the mapping.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class CustomerResponse
    {
        /// <summary>
        /// Read from the guid_id key; every response type in this folder carries the same key.
        /// </summary>
        [JsonProperty(PropertyName = "guid_id")]
        public Guid Guid { get; set; }
        [JsonProperty(PropertyName = "str_no")]
        public string CustomerNumber { get; set; }
        [JsonProperty(PropertyName = "str_corporateno")]
        public string CorporateNumber { get; set; }
        /// <summary>
        /// Filled from the invoice name key, so it holds the name that appears on invoices.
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
        [JsonProperty(PropertyName = "str_einvoice_id")]
        public string EInvoiceId { get; set; }
        /// <summary>
        /// Nullable, so a JSON null or a missing key leaves it null instead of failing or
        /// defaulting to 0; BuildService behaves the same way.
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
