/*
 * Factory that registers the comment notification job with the external sync framework. It holds
 * the services received through its constructor. AppliesTo picks it for configs whose ResourceType
 * matches NotificationOnComment. Create builds a new job per call, with a fresh config wrapper and
 * the shared services.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.Services.Comment;
using ZalsaLio.Core.Services.EmailLog;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.NotificationOnComment
{
    public class NotificationOnCommentFactory : IExternalSyncFactory
    {
        private readonly ILogger<NotificationOnComment> _logger;
        private readonly ICommentService _commentService;
        private readonly IEmailLogService _emailLogService;
        private readonly IMetaSettingRepository _metaSettingsRepository;

        public NotificationOnCommentFactory(ILogger<NotificationOnComment> logger, ICommentService commentService, IEmailLogService emailLogService, IMetaSettingRepository metaSettingRepository)
        {
            _logger = logger;
            _commentService = commentService;
            _emailLogService = emailLogService;
            _metaSettingsRepository = metaSettingRepository;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // The stored ResourceType is an int, so the enum is cast for the comparison.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.NotificationOnComment;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Each call wraps the given sync config anew, so every job reads its own parameters
            // while the injected services are shared.
            return new NotificationOnComment(new NotificationOnCommentConfig(syncConfig), _commentService, _emailLogService, _logger, _metaSettingsRepository);
        }
    }
}
