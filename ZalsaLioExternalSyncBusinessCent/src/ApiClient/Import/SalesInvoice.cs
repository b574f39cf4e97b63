using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Rekyl: Kundfakturor
    /// </summary>
    public class SalesInvoice
    {
        /// <summary>
        /// Value-typed members here (InvoiceDate, Sum, Total, systemModifiedAt, Guid, DraftId) fail
        /// deserialization on a JSON null. DocumentNumber and PreInvoiceId have int_ keys but are
        /// strings, so a JSON number arrives as its text, e.g. 10045 becomes "10045". DueDate stays
        /// unparsed text.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Dokumentnr, är int i verkligheten
        /// </summary>
        [JsonProperty("int_documentno")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Arbetsplats
        /// </summary>
        [JsonProperty("str_project")]
        public string Project { get; set; }

        /// <summary>
        /// Fakturadatum
        /// </summary>
        [JsonProperty("time_invoicedate")]
        public DateTime InvoiceDate { get; set; }

        /// <summary>
        /// Kundens namn
        /// </summary>
        [JsonProperty("str_customername")]
        public string CustomerName { get; set; }

        /// <summary>
        /// Förfallodatum
        /// </summary>
        [JsonProperty("str_due_date")]
        public string DueDate { get; set; }

        /// <summary>
        /// Fakturatyp
        /// </summary>
        [JsonProperty("str_invoicetype")]
        public string str_invoicetype { get; set; }

        /// <summary>
        /// Belopp inklusive moms?
        /// </summary>
        [JsonProperty("dec_sum")]
        public decimal Sum { get; set; }

        /// <summary>
        /// Summa fakturan borde ha i Excel.
        /// </summary>
        [JsonProperty("dec_total")]
        public decimal Total { get; set; }

        /// <summary>
        /// Senast ändrad i Business Central (för abonnemang)
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        /// <summary>
        /// Internt fält för att identifiera unik faktura (Targetid från Rekyl)
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }

        /// <summary>
        /// För att filtrera bort utkast som hålls manuellt i Business Central
        /// </summary>
        [JsonProperty("draft_guid_id")]
        public Guid DraftId { get; set; }

        /// <summary>
        /// ID för faktura/godkänn faktura (i Rekyl = preInvoiceId, en int som alltid ökar)
        /// </summary>
		[JsonProperty("int_preinvoice_id")]
        public string PreInvoiceId { get; set; }
    }
}
