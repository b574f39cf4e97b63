/*
 * Supplier invoice request body: a header of SupplierInvoiceRequest fields with its cost lines
 * nested as a list of SupplierInvoiceLine under the purchaseLinesImport key, both serialized by
 * Newtonsoft.Json through their JsonProperty names. Its header keys match those read back in
 * SupplierInvoiceResponse, apart from str_ocr_no and the line list, which have no counterpart
 * there.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export
{
    public class SupplierInvoiceRequest
    {
        [JsonProperty("str_documentno")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Held as a string even though its key carries an int_ prefix, so whatever text is set is
        /// sent as a JSON string.
        /// </summary>
        [JsonProperty("int_supplier_invoice_id")]
        public string SupplierInvoiceId { get; set; }

        [JsonProperty("int_status")]
        public int? Status { get; set; }

        [JsonProperty("str_type_of_invoice")]
        public string InvoiceType { get; set; }

        [JsonProperty("str_supplier_number")]
        public string SupplierNumber { get; set; }

        [JsonProperty("str_customer_number")]
        public string CustomerNumber { get; set; }

        [JsonProperty("str_invoice_number")]
        public string InvoiceNumber { get; set; }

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

        /// <summary>
        /// The header's work order is a string, while each line's Workorder is int?, so the same
        /// key int_workorder carries different JSON types at the two levels.
        /// </summary>
        [JsonProperty("int_workorder")]
        public string WorkorderId { get; set; }

        [JsonProperty("str_hash")]
        public string Hash { get; set; }

        [JsonProperty("str_attester")]
        public string Attester { get; set; }

        [JsonProperty("str_ocr_no")]
        public string OcrNumber { get; set; }

        /// <summary>
        /// Each element becomes one object in the JSON array under purchaseLinesImport, and an
        /// empty list sends an empty array.
        /// </summary>
        [JsonProperty("purchaseLinesImport")]
        public List<SupplierInvoiceLine> Lines { get; set; }
    }

    public class SupplierInvoiceLine
    {
        [JsonProperty("str_account_number")]
        public string AccountNumber { get; set; }

        [JsonProperty("str_profitcentre")]
        public string ProfitCentre { get; set; }

        [JsonProperty("str_project")]
        public string Project { get; set; }

        /// <summary>
        /// Amount is a plain decimal, so every line carries a value, 0 if unset, while the other
        /// numeric line fields are nullable.
        /// </summary>
        [JsonProperty("dec_amount")]
        public decimal Amount { get; set; }

        [JsonProperty("int_workorder")]
        public int? Workorder { get; set; }

        [JsonProperty("dec_vat_percentage")]
        public decimal? VatPercentage { get; set; }

        [JsonProperty("time_accrual_start_date")]
        public string AccrualStartDate { get; set; }

        [JsonProperty("int_accrual_months")]
        public int? AccrualMonths { get; set; }

        [JsonProperty("str_accrual_counter_account")]
        public string AccrualCounterAccount { get; set; }

        [JsonProperty("str_accrual_counter_project")]
        public string AccrualCounterProject { get; set; }

        [JsonProperty("str_accrual_counter_profitcentre_code")]
        public string AccrualCounterProfitCentre { get; set; }

    }
}
