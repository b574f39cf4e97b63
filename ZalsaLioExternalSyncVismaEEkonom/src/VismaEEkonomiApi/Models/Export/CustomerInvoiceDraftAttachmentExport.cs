/*
 * Describes one attachment for an invoice draft: its content type, file name, document id, and
 * content given as Data or Url.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class CustomerInvoiceDraftAttachmentExport
    {
        public string? ContentType { get; set; }
        public string? FileName { get; set; }
        public string? DocumentId { get; set; }
        public string? Data { get; set; }
        public string? Url { get; set; }
    }
}
