/*
 * Wraps an attachment entity and reads its file name, content type and bytes straight from that
 * entity each time a property is read.
 */
using ZalsaLio.Core.Infrastructure.Attachment;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Attachment
{
    public class AttachmentDto : IAttachmentDto
    {
        private readonly EntityFramework.Attachment _attachment;

        public AttachmentDto(EntityFramework.Attachment attachment)
        {
            _attachment = attachment;
        }

        public string FileName => _attachment.str_filename;
        public string ContentType => _attachment.str_contenttype;
        public byte[] Blob => _attachment.bin_attachment;
    }
}
