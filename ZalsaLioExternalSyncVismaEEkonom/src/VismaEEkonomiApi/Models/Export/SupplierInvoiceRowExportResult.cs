/*
 * Describes a supplier invoice row as returned by the API. It adds id, VAT, two more cost centres,
 * quantity, weight, delivery, line number and text to the shared base fields.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class SupplierInvoiceRowExportResult : SupplierInvoiceRowExportBase
    {
        public string Id { get; set; }
        public string VatCodeId { get; set; }
        public decimal? VatAmount { get; set; }
        public string CostCenterItemId2 { get; set; }
        public string CostCenterItemId3 { get; set; }
        public decimal? Quantity { get; set; }
        public decimal? Weight { get; set; }
        public DateTime? DeliveryDate { get; set; }
        public int? HarvestYear { get; set; }
        public int? LineNumber { get; set; }
        public string TransactionText { get; set; }
        /// <summary>
        /// The amounts and account number reuse the export row's names but are nullable, so missing
        /// values stay null instead of zero.
        /// </summary>
        public decimal? DebetAmount { get; set; }
        public decimal? CreditAmount { get; set; }
        public int? AccountNumber { get; set; }
    }
}
