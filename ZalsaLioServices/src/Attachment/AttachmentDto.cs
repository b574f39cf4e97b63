/*
 * Adapts an attachment record from the infrastructure layer to the service-facing attachment
 * model. Each property read is forwarded to the wrapped object at access time.
 */
using ZalsaLio.Core.Infrastructure.Attachment;
using ZalsaLio.Core.Services.Attachment;

namespace ZalsaLio.Services.Attachment
{
    public class AttachmentDto : IAttachmentModel
    {
        private readonly IAttachmentDto _model;

        public AttachmentDto(IAttachmentDto model)
        {
            _model = model;
        }

        public string FileName => _model.FileName;

        public string ContentType => _model.ContentType;

        public byte[] Blob => _model.Blob;
    }
}
