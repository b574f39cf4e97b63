/*
 * Fetches one attachment by integer id as its file name, content type and raw bytes.
 */
namespace ZalsaLio.Core.Infrastructure.Attachment
{
    public interface IAttachmentRepository
    {

        IAttachmentDto Get(int attachmentId);
    }

    public interface IAttachmentDto
    {
        string FileName { get; }

        string ContentType { get; }

        byte[] Blob { get; }

    }
}
