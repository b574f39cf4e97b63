/*
 * Carries an attachment's content type, file name and URL, each optional.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class AttachmentUploadExport
    {
        public string? ContentType { get; set; }
        public string? FileName { get; set; }
        public string? Url { get; set; }
    }
}
