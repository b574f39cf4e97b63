using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    /// <summary>
    /// Request för att exportera faktura.
    /// </summary>
    public class InvoiceRequest
    {
        /// <summary>
        /// Normal, avancerad, Kredit
        /// </summary>
        [JsonProperty("str_type_of_invoice")]
        public string InvoiceType { get; set; }

        /// <summary>
        /// Rekyl: invoiceId
        /// </summary>
        [JsonProperty("int_preinvoice_id")]
        public string PreInvoiceId { get; set; }

        /// <summary>
        /// Rekyl: Fakturanummer i detta fallet alltid draft. Bussiness Central sätter fakturanumret och skickar tillbaks detta i svaret.
        /// </summary>
        [JsonProperty("str_no")]
        public string InvoiceNumber { get; set; }

        /// <summary>
        /// Rekyl: fakturan fakturamottagarens namn
        /// </summary>
        [JsonProperty("str_invoice_name")]
        public string Name { get; set; }

        /// <summary>
        /// Rekyl: fakturadress rad 1
        /// </summary>
        [JsonProperty("str_invoice_address1")]
        public string Address1 { get; set; }

        /// <summary>
        /// Rekyl: fakturadress rad 2
        /// </summary>
        [JsonProperty("str_invoice_address2")]
        public string Address2 { get; set; }

        /// <summary>
        /// Rekyl: fakturadress postkod
        /// </summary>
        [JsonProperty("str_invoice_postcode")]
        public string PostCode { get; set; }

        /// <summary>
        /// Rekyl: fakturadress stad
        /// </summary>
        [JsonProperty("str_invoice_city")]
        public string City { get; set; }

        /// <summary>
        /// * str_marking eller str_invoicemarking avändas för att styra mottagare, str_marking används i Rekyl för att visa i appen, men är inte relevant för koppling.
        /// </summary>
        [JsonProperty("str_invoicemarking")]
        public string Marking { get; set; }

        /// <summary>
        /// Rekyl: ansvarig.
        /// </summary>
        [JsonProperty("int_manager")]
        public string Manager { get; set; }

        /// <summary>
        /// Nullable int, so an unset value is written as JSON null unless serializer settings drop
        /// nulls. A set value goes out as a number.
        /// </summary>
        [JsonProperty("int_buildservice")]
        public int? BuildService { get; set; }

        /// <summary>
        /// Same rule as BuildService.
        /// </summary>
        [JsonProperty("int_manualexport")]
        public int? ManualExport { get; set; }

        [JsonProperty("str_project")]
        public string Project { get; set; }

        [JsonProperty("str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        [JsonProperty("str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        /// <summary>
        /// Plain string, so the assigned text goes out unchanged and no date formatting is applied
        /// here.
        /// </summary>
        [JsonProperty("time_date")]
        public string Date { get; set; }

        /// <summary>
        /// The key is str_profitcentre here, while the import shapes read int_profitcentre.
        /// </summary>
        [JsonProperty("str_profitcentre")]
        public string Profitcentre { get; set; }

        /// <summary>
        /// Typed string although the key has an int_ prefix, so the count goes out quoted, e.g. "3"
        /// rather than 3. PreInvoiceId and Manager behave the same way.
        /// </summary>
        [JsonProperty("int_attachments")]
        public string AttachmentCount { get; set; }

        /// <summary>
        /// Rekyls faktura-specifika produkt
        /// </summary>
        [JsonProperty("salesLinesImport")]
        public List<InvoiceLine> Lines { get; set; }
	}

	/// <summary>
	/// Innehåll på fakturans rad
	/// </summary>
	public class InvoiceLine
    {
        /// <summary>
        /// Text, Produkt eller Total ska vara med, kan kanske göra justeringsrad likadant med?
        /// </summary>
        [JsonProperty("str_type_of_row")]
        public string TypeOfRow { get; set; }

        /// <summary>
        /// Benämning
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Används även i Rekyl för justerad artikel
        /// </summary>
        [JsonProperty("str_imported_articleno")]
        public string ImportedArticleNumber { get; set; }


        /// <summary>
        /// Nullable, so a text-only row can leave quantity and prices unset, and they go out as
        /// JSON null.
        /// </summary>
        [JsonProperty("dec_quantity")]
        public decimal? Quantity { get; set; }

        [JsonProperty("str_unit")]
        public string Unit { get; set; }

        [JsonProperty("dec_price")]
        public decimal? Price { get; set; }

        /// <summary>
        /// Sent as assigned. Nothing here computes it from Quantity and Price.
        /// </summary>
        [JsonProperty("dec_pricesum")]
        public decimal? PriceSum { get; set; }

        /// <summary>
        /// Används ej. Rabatt anges i Rekyl som antingen pris, men är ett perfekt fält i rekyl med båda pris + rabatt som anges i faktura.
        /// </summary>
        [JsonProperty("dec_discount")]
        public decimal? Discount { get; set; }
    }
}
