/*
 * Fetches one attachment by integer id as a file name, a content type and raw bytes.
 */
namespace ZalsaLio.Core.Services.Attachment;

public interface IAttachmentModel
{
    string FileName { get; }
    string ContentType { get; }
    byte[] Blob { get; }
}

public interface IAttachmentService
{
    IAttachmentModel Get(int attachmentId);
}
