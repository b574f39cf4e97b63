/*
 * Supplier invoice record as deserialized by Newtonsoft.Json. It holds the same header keys that
 * SupplierInvoiceRequest sends, plus the odata properties, systemModifiedAt and guid_id. The two
 * odata properties have no attribute and bind by their own names.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class SupplierInvoiceResponse
    {
        // Odata-/odataetag for updates and patches
        public string odatacontext { get; set; }
        public string odataetag { get; set; }

        [JsonProperty("str_documentno")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Read into a string despite the int_ prefix of its key.
        /// </summary>
        [JsonProperty("int_supplier_invoice_id")]
        public string SupplierInvoiceId { get; set; }

        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        [JsonProperty("str_type_of_invoice")]
        public string TypeOfInvoice { get; set; }

        [JsonProperty("str_supplier_number")]
        public string SupplierNumber { get; set; }

        [JsonProperty("str_invoice_number")]
        public string InvoiceNumber { get; set; }

        /// <summary>
        /// Status and the other numeric fields are nullable, so absent values stay null.
        /// </summary>
        [JsonProperty("int_status")]
        public int? Status { get; set; }

        [JsonProperty("str_invoice_date")]
        public string InvoiceDate { get; set; }

        [JsonProperty("str_due_date")]
        public string DueDate { get; set; }

        [JsonProperty("int_constructionvat")]
        public int? ConstructionVat { get; set; }

        [JsonProperty("dec_total")]
        public decimal? Total { get; set; }

        [JsonProperty("dec_vat_amount")]
        public decimal? VatAmount { get; set; }

        [JsonProperty("str_currency_code")]
        public string CurrencyCode { get; set; }

        [JsonProperty("str_credit_number")]
        public string CreditNumber { get; set; }

        [JsonProperty("str_delivery_date")]
        public string DeliveryDate { get; set; }

        [JsonProperty("int_workorder")]
        public string WorkorderId { get; set; }

        [JsonProperty("str_attester")]
        public string Attester { get; set; }

        [JsonProperty("str_hash")]
        public string Hash { get; set; }

        /// <summary>
        /// Non-nullable DateTime, so a record without this key gets DateTime.MinValue rather than
        /// null.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
