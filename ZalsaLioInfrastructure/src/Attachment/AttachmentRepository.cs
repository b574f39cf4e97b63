/*
 * Loads one attachment by id in a short-lived context and returns it wrapped in an AttachmentDto.
 */
using ZalsaLio.Core.Infrastructure.Attachment;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Attachment
{
    public class AttachmentRepository : IAttachmentRepository
    {
        private readonly ISystemOptions _systemOptions;

        public AttachmentRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public IAttachmentDto Get(int attachmentId)
        {
            using (Entities context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Find looks the row up by its primary key.
                var attachment = context.Attachments.Find(attachmentId);
                return new AttachmentDto(attachment);
            };
        }
    }
}
