/*
 * Receives the customer record returned when one is created, mapping the prefixed JSON keys onto
 * readable property names.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    /// <summary>
    /// Svar från BC när en kund skapas
    /// </summary>
    public class CustomerResponse
    {
        /// <summary>
        /// Rekyls och BC:s TargetId
        /// </summary>
        [JsonProperty(PropertyName = "guid_id")]
        public Guid Guid { get; set; }

        /// <summary>
        /// Kept as a string, so any leading zeros or letters in the customer number survive.
        /// </summary>
        [JsonProperty(PropertyName = "str_no")]
        public string CustomerNumber { get; set; }

        [JsonProperty(PropertyName = "str_corporateno")]
        public string CorporateNumber { get; set; }

        /// <summary>
        /// Assigner holds the invoice name key, not a separate assigner field.
        /// </summary>
        [JsonProperty(PropertyName = "str_invoice_name")]
        public string Assigner { get; set; }

        /// <summary>
        /// The address lines, post code and city are the invoice address, matching the invoice name
        /// key.
        /// </summary>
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
        /// The e-invoice id is read as is, and nothing here validates it.
        /// </summary>
        [JsonProperty(PropertyName = "str_einvoice_id")]
        public string EInvoiceId { get; set; }

        /// <summary>
        /// A nullable int, so an absent or null key leaves null rather than 0; the same holds for
        /// BuildService below.
        /// </summary>
        [JsonProperty(PropertyName = "int_private_customer")]
        public int? PrivateCustomer { get; set; }

        /// <summary>
        /// Both tax reduction fields are plain strings with no format check on read.
        /// </summary>
        [JsonProperty(PropertyName = "str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        [JsonProperty(PropertyName = "str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        [JsonProperty(PropertyName = "int_buildservice")]
        public int? BuildService { get; set; }
    }
}
