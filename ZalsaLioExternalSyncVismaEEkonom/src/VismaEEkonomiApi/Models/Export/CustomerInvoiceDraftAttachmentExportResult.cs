/*
 * Returned attachment id, owning document id, document type and original file name; DocumentType
 * defaults to zero.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class CustomerInvoiceDraftAttachmentExportResult
    {
        public string? Id { get; set; }
        public string? DocumentId { get; set; }
        public int DocumentType { get; set; }
        public string? OriginalFileName { get; set; }
    }
}
