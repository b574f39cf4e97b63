/*
 * Request and response shapes for customer invoices exchanged as JSON. An InvoiceRequest carries
 * header fields plus a list of InvoiceLine rows, serialized under the salesLinesImport key.
 * InvoiceResponse is read back with its own property set, most of it named after the JSON keys
 * themselves. Json.NET binds each property through its JsonProperty name, so C# names can differ
 * from wire names without effect.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class InvoiceRequest
    {
        [JsonProperty("str_type_of_invoice")]
        public string InvoiceType { get; set; }

        /// <summary>
        /// Held as a string even though the key starts with int_. Json.NET writes it as a JSON
        /// string, and reading a numeric JSON value into it yields its text. Manager and
        /// AttachmentCount behave the same way.
        /// </summary>
        [JsonProperty("int_preinvoice_id")]
        public string PreInvoiceId { get; set; }

        [JsonProperty("str_no")]
        public string InvoiceNumber { get; set; }

        [JsonProperty("str_invoice_name")]
        public string Name { get; set; }

        [JsonProperty("str_invoice_address1")]
        public string Address1 { get; set; }

        [JsonProperty("str_invoice_address2")]
        public string Address2 { get; set; }

        [JsonProperty("str_invoice_postcode")]
        public string PostCode { get; set; }

        [JsonProperty("str_invoice_city")]
        public string City { get; set; }

        [JsonProperty("str_invoicemarking")]
        public string Marking { get; set; }
        
        [JsonProperty("int_manager")]
        public string Manager { get; set; }

        [JsonProperty("int_buildservice")]
        public int? BuildService { get; set; }

        [JsonProperty("int_manualexport")]
        public int? ManualExport { get; set; }

        [JsonProperty("str_project")]
        public string Project { get; set; }

        [JsonProperty("str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        [JsonProperty("str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        /// <summary>
        /// The date travels as a plain string, so nothing here enforces a format; the text the
        /// caller sets is what goes out under time_date.
        /// </summary>
        [JsonProperty("time_date")]
        public string Date { get; set; }
       
        [JsonProperty("str_profitcentre")]
        public string Profitcentre { get; set; }

        [JsonProperty("int_attachments")]
        public string AttachmentCount { get; set; }

        /// <summary>
        /// Written as a JSON array under salesLinesImport, with each element mapped by
        /// InvoiceLine's own keys, so header and rows go out in one request body.
        /// </summary>
        [JsonProperty("salesLinesImport")]
        public List<InvoiceLine> Lines { get; set; }
    }

    /// <summary>
    /// One invoice row. Quantity, price, sum and discount are nullable decimals, so a row can leave
    /// any of them unset, and decimal keeps amounts such as 12.50 exact with no binary rounding.
    /// </summary>
    public class InvoiceLine
    {
        [JsonProperty("str_type_of_row")]
        public string TypeOfRow { get; set; } 

        [JsonProperty("str_name")]
        public string Name { get; set; }

        [JsonProperty("str_imported_articleno")]
        public string ImportedArticleNumber { get; set; }

        [JsonProperty("dec_quantity")]
        public decimal? Quantity { get; set; }

        [JsonProperty("str_unit")]
        public string Unit { get; set; }

        [JsonProperty("dec_price")]
        public decimal? Price { get; set; }

        [JsonProperty("dec_pricesum")]
        public decimal? PriceSum { get; set; }

        [JsonProperty("dec_discount")]
        public decimal? Discount { get; set; }
    }

    public class InvoiceResponse
    {
        /// <summary>
        /// These two have no JsonProperty attribute, so Json.NET binds them by their own names,
        /// matched case-insensitively.
        /// </summary>
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("str_type_of_invoice")]
        public string InvoiceType { get; set; }

        [JsonProperty("str_no")]
        public string str_no { get; set; }

        [JsonProperty("str_invoice_address1")]
        public string str_invoice_address1 { get; set; }

        [JsonProperty("str_invoice_address2")]
        public string str_invoice_address2 { get; set; }

        [JsonProperty("str_invoice_postcode")]
        public string str_invoice_postcode { get; set; }

        [JsonProperty("str_invoice_city")]
        public string str_invoice_city { get; set; }

        [JsonProperty("str_invoice_name")]
        public string str_invoice_name { get; set; }

        [JsonProperty("int_preinvoice_id")]
        public string PreInvoiceId { get; set; }

        [JsonProperty("str_invoicemarking")]
        public string str_invoicemarking { get; set; }

        /// <summary>
        /// Read from str_manager, a different key from the int_manager key that InvoiceRequest
        /// writes.
        /// </summary>
        [JsonProperty("str_manager")]
        public string str_manager { get; set; }

        /// <summary>
        /// These three ints are non-nullable: a missing key leaves 0, and a JSON null makes
        /// Json.NET throw while converting, unlike the nullable fields in InvoiceRequest.
        /// </summary>
        [JsonProperty("int_buildservice")]
        public int int_buildservice { get; set; }

        [JsonProperty("int_manualexport")]
        public int int_manualexport { get; set; }

        [JsonProperty("int_taxreductiontype")]
        public int int_taxreductiontype { get; set; }

        [JsonProperty("str_tax_reduction_description_or_property")]
        public string str_tax_reduction_description_or_property { get; set; }

        [JsonProperty("str_tax_reduction_housing_cooperative_identity_number")]
        public string str_tax_reduction_housing_cooperative_identity_number { get; set; }

        [JsonProperty("time_date")]
        public string time_date { get; set; }

        [JsonProperty("int_office")]
        public string int_office { get; set; }

        [JsonProperty("str_project")]
        public string str_project { get; set; }

        [JsonProperty("str_profitcentre")]
        public string str_profitcentre { get; set; }

        [JsonProperty("str_workingsite")]
        public string str_workingsite { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
