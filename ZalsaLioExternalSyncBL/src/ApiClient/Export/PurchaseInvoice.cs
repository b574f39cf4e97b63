/*
 * Request and response shapes for supplier invoices as JSON. SupplierInvoiceRequest holds the
 * header and a list of SupplierInvoiceLine rows under the purchaseLinesImport key. Each line names
 * an account, a profit centre, a project and an amount, with optional accrual fields.
 * SupplierInvoiceResponse reads back the header keys plus a modification timestamp and guid_id,
 * but no lines.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Export
{
    public class SupplierInvoiceRequest
    {
        [JsonProperty("str_documentno")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Kept as a string despite its int_ key, like WorkorderId. Json.NET writes it as a JSON
        /// string and turns a numeric response value into text.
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

        /// <summary>
        /// Invoice, due and delivery dates are plain strings, so their format is whatever the
        /// caller writes.
        /// </summary>
        [JsonProperty("str_invoice_date")]
        public string InvoiceDate { get; set; }

        [JsonProperty("str_due_date")]
        public string DueDate { get; set; }

        [JsonProperty("int_constructionvat")]
        public int? ConstructionVat { get; set; }

        /// <summary>
        /// Total and VatAmount are set independently of the lines; no property here sums the line
        /// Amounts into them.
        /// </summary>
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

        /// <summary>
        /// Sent as an opaque string under str_hash, and SupplierInvoiceResponse reads it back under
        /// the same key.
        /// </summary>
        [JsonProperty("str_hash")]
        public string Hash { get; set; }

        [JsonProperty("str_attester")]
        public string Attester { get; set; }

        /// <summary>
        /// Written as a JSON array under purchaseLinesImport. SupplierInvoiceResponse has no
        /// matching property, so lines are not read back.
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
        /// The only non-nullable number on a line, so an unset Amount stays 0 on the object instead
        /// of null.
        /// </summary>
        [JsonProperty("dec_amount")]
        public decimal Amount { get; set; }

        /// <summary>
        /// On a line the work order is a nullable int, while the header's WorkorderId is a string
        /// under the same int_workorder key.
        /// </summary>
        [JsonProperty("int_workorder")]
        public int? Workorder { get; set; }

        [JsonProperty("dec_vat_percentage")]
        public decimal? VatPercentage { get; set; }

        //Periodiseringfält
        [JsonProperty("time_accrual_start_date")]
        public string AccrualStartDate { get; set; }

        /// <summary>
        /// Together with AccrualStartDate, these give an accrual's month count and its counter
        /// account, project and profit centre codes; every one of them is optional.
        /// </summary>
        [JsonProperty("int_accrual_months")]
        public int? AccrualMonths { get; set; }

        [JsonProperty("str_accrual_counter_account")]
        public string AccrualCounterAccount { get; set; }

        [JsonProperty("str_accrual_counter_project")]
        public string AccrualCounterProject { get; set; }

        [JsonProperty("str_accrual_counter_profitcentre_code")]
        public string AccrualCounterProfitCentre { get; set; }
    }

    public class SupplierInvoiceResponse
    {
        /// <summary>
        /// Bound by property name because it has no JsonProperty attribute, and odataetag likewise.
        /// </summary>
        public string odatacontext { get; set; }

        public string odataetag { get; set; }

        [JsonProperty("str_documentno")]
        public string DocumentNumber { get; set; }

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
        /// Parsed to a DateTime; because the type is not nullable, a JSON null here fails
        /// deserialization.
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
