using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    /// <summary>
    /// Read-back of a sales invoice. Unlike the other responses it has no systemModifiedAt, and
    /// several fields keep their wire names as property names.
    /// </summary>
    public class InvoiceResponse
    {
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("str_type_of_invoice")]
        public string InvoiceType { get; set; }

        [JsonProperty("str_no")]
        public string str_no { get; set; }    // Temp invoice number (not used in rekyl)

        [JsonProperty("str_invoice_address1")]
        public string str_invoice_address1 { get; set; }    // Invoice address line 1

        [JsonProperty("str_invoice_address2")]
        public string str_invoice_address2 { get; set; }    // Invoice address line 2

        [JsonProperty("str_invoice_postcode")]
        public string str_invoice_postcode { get; set; }    // Invoice postcode

        [JsonProperty("str_invoice_city")]
        public string str_invoice_city { get; set; }    // Invoice city

        [JsonProperty("str_invoice_name")]
        public string str_invoice_name { get; set; }    // Name of invoice receiver (company or private person)

        /// <summary>
        /// Held as text even though the key has an int_ prefix, as is int_office below.
        /// </summary>
        [JsonProperty("int_preinvoice_id")]
        public string PreInvoiceId { get; set; }

        [JsonProperty("str_invoicemarking")]
        public string str_invoicemarking { get; set; }  // Invoice reference

        [JsonProperty("str_manager")]
        public string str_manager { get; set; }    // manager code

        /// <summary>
        /// int_buildservice, int_manualexport and int_taxreductiontype are non-nullable. A missing
        /// key reads as 0 and cannot be told apart from an explicit 0.
        /// </summary>
        [JsonProperty("int_buildservice")]
        public int int_buildservice { get; set; }    // Skattefri bygg och takservice value

        [JsonProperty("int_manualexport")]
        public int int_manualexport { get; set; }

        [JsonProperty("int_taxreductiontype")]
        public int int_taxreductiontype { get; set; }    // Skattereductiontype value

        [JsonProperty("str_tax_reduction_description_or_property")]
        public string str_tax_reduction_description_or_property { get; set; }    // ROT 

        [JsonProperty("str_tax_reduction_housing_cooperative_identity_number")]
        public string str_tax_reduction_housing_cooperative_identity_number { get; set; }

        /// <summary>
        /// Kept as the raw string from the service. No date parsing happens here, so its format is
        /// whatever the reply carries.
        /// </summary>
        [JsonProperty("time_date")]
        public string time_date { get; set; }    // Invoice date

        [JsonProperty("int_office")]
        public string int_office { get; set; }    // Not used in rekyl

        [JsonProperty("str_project")]
        public string str_project { get; set; }    // Project code

        [JsonProperty("str_profitcentre")]
        public string str_profitcentre { get; set; }    // Not used in rekyl

        [JsonProperty("str_workingsite")]
        public string str_workingsite { get; set; }    // Not used in rekyl

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
