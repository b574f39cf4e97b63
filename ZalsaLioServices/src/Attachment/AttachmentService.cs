/*
 * Looks up one attachment by id through the repository and returns it wrapped in an AttachmentDto
 * as the attachment model. The id is passed on to the repository without any check.
 */
using ZalsaLio.Core.Infrastructure.Attachment;
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Attachment;
using Ardalis.GuardClauses;

namespace ZalsaLio.Services.Attachment
{
    public class AttachmentService : IAttachmentService
    {
        private readonly IAttachmentRepository _attachmentRepository;
        
        public AttachmentService(IAttachmentRepository attachmentRepository)
        {
            _attachmentRepository = attachmentRepository;
        }

        public IAttachmentModel Get(int attachmentId)
        {
            return new AttachmentDto(_attachmentRepository.Get(attachmentId));
        }
    }
}
