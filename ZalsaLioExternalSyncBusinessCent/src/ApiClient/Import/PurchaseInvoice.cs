using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Faktura inkommande
    /// </summary>
    public class PurchaseInvoice
    {
        /// <summary>
        /// Unlike SalesInvoice, most value-typed members here are nullable (RowId, InvoiceDate,
        /// Sum, InvoiceTotal, systemModifiedAt, InvoiceId), so a JSON null or missing key leaves
        /// null instead of failing. DraftId is the exception and fails on a JSON null.
        /// DocumentNumber, SupplierInvoiceId and ProfitCenter have int_ keys but are strings, so a
        /// JSON number arrives as its text, e.g. 42 becomes "42". Sum and InvoiceTotal are read
        /// independently, and nothing here ties net to gross. Dim3 to Dim8 are plain text.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// ? Rekyls guid id ? (det verkar vara samma som targetid + targettype ?, det är ett Guid, vi hade targetid som string, som inte funkar med Guid.)
        /// verkar inte göra något
        /// </summary>
        [JsonProperty("systemId")]
        public Guid? RowId { get; set; }

        /// <summary>
        /// Dokumentnr, hamnar där i affärssystemet
        /// </summary>
        [JsonProperty("int_documentno")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Faktura-id
        /// </summary>
        [JsonProperty("int_supplier_invoice_id")]
        public string SupplierInvoiceId { get; set; }

        /// <summary>
        /// * Används i Rekyl vid exportering
        /// Kontonr (används av Rekyl för att ta reda på moms, om det inte finns eller om summan för verifikatet ska skrivas av kontot)
        /// </summary>
        [JsonProperty("str_account_number")]
        public string AccountNumber { get; set; }

        /// <summary>
        /// Arbetsplats
        /// </summary>
        [JsonProperty("str_project")]
        public string Project { get; set; }

        /// <summary>
        /// Resultatställe
        /// </summary>
        [JsonProperty("int_profitcentre")]
        public string ProfitCenter { get; set; }

        /// <summary>
        /// Datum
        /// </summary>
        [JsonProperty("time_supplierinvoicedate")]
        public DateTime? InvoiceDate { get; set; }

        /// <summary>
        /// Rekylbruk: Bokstav för leverantör (initialer). Det ska vara 2 till 3 bokstäver.
        /// </summary>
        [JsonProperty("str_suppliername")]
        public string SupplierName { get; set; }

        /// <summary>
        /// Rekylbruk: Kod för leverantör. Det ska vara 5 siffror.
        /// </summary>
        [JsonProperty("str_supplierinvoiceno")]
        public string SupplierInvoiceNumber { get; set; }

        /// <summary>
        /// Fakturatyp	
        /// </summary>
        [JsonProperty("str_supplierinvoicetype")]
        public string str_supplierinvoicetype { get; set; }

        /// <summary>
        /// Belopp (netto)	
        /// </summary>
        [JsonProperty("dec_sum")]
        public decimal? Sum { get; set; }

        /// <summary>
        /// Guid för att se vilket utkast som ska uppdateras
        /// </summary>
        [JsonProperty("draft_guid_id")]
        public Guid DraftId { get; set; }

        /// <summary>
        /// Belopp (brutto)	
        /// </summary>
        [JsonProperty("dec_invoice_total")]
        public decimal? InvoiceTotal { get; set; }

        /// <summary>
        /// Senast ändrad, vi måste hämta men inte använda
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime? systemModifiedAt { get; set; }

        /// <summary>
        /// Guid från Rekyl (targetid)
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid? InvoiceId { get; set; }

        /// <summary>
        /// Fält 3
        /// </summary>
        [JsonProperty("str_dim3")]
        public string Dim3 { get; set; }

        /// <summary>
        /// Fält 4
        /// </summary>
        [JsonProperty("str_dim4")]
        public string Dim4 { get; set; }

        /// <summary>
        /// Fält 5
        /// </summary>
        [JsonProperty("str_dim5")]
        public string Dim5 { get; set; }

        /// <summary>
        /// Fält 6
        /// </summary>
        [JsonProperty("str_dim6")]
        public string Dim6 { get; set; }

        /// <summary>
        /// Fält 7
        /// </summary>
        [JsonProperty("str_dim7")]
        public string Dim7 { get; set; }

        /// <summary>
        /// Fält 8
        /// </summary>
        [JsonProperty("str_dim8")]
        public string Dim8 { get; set; }
    }
}
