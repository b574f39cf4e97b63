/*
 * Describes an attachment as returned by the accounting API: its id, file details, a temporary
 * URL, the linked document and supplier data. Every member is nullable, so fields missing from a
 * response simply stay null.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class AttachmentExportResult
    {
        public string? Id { get; set; }
        public int? AttachedDocumentType { get; set; }
        public string? ContentType { get; set; }
        public string? FileName { get; set; }
        public string? TemporaryUrl { get; set; }
        public string? DocumentId { get; set; }
        public string? Comment { get; set; }
        public string? SupplierName { get; set; }
        public decimal? AmountInvoiceCurrency { get; set; }
        public int? Type { get; set; }
        public int? AttachmentStatus { get; set; }
        public string? UploadedBy { get; set; }
        public DateTime? ImageDate { get; set; }
    }
}
