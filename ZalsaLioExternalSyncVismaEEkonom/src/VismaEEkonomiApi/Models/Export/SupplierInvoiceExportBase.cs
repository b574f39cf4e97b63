/*
 * Holds the supplier invoice fields shared by the export shape and the returned result: supplier,
 * number, amounts, dates, message, OCR, attachments and currency. The dates are plain strings, and
 * the constructor creates Attachments as an empty list.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public abstract class SupplierInvoiceExportBase
    {
        /// <summary>
        /// SupplierId and InvoiceNumber are declared non-nullable, but null! lets them start out
        /// null until assigned.
        /// </summary>
        public string SupplierId { get; set; } = null!;
        public string InvoiceNumber { get; set; } = null!;
        public decimal TotalAmount { get; set; }
        public string Message { get; set; }
        public string InvoiceDate { get; set; }
        public string DueDate { get; set; }
        public decimal Vat { get; set; }
        public bool? IsCreditInvoice { get; set; }
        public string OcrNumber { get; set; }
        public List<string> Attachments { get; set; }
        public string CurrencyCode { get; set; }

        public SupplierInvoiceExportBase()
        {
            Attachments = new List<string>();
        }
    }
}
