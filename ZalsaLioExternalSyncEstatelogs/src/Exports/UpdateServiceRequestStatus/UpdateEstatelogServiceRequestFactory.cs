/*
 * Connects the status update export to the external sync framework. AppliesTo picks configs whose
 * resource type is UpdateServiceRequestStatus. Create then wraps that config, builds a repository
 * bound to its base URL and token, and returns a sync job. The workorder service and logger are
 * shared by every job, but each job gets its own repository.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class UpdateEstatelogServiceRequestFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ILogger<EstatelogsRepository> _repositoryLogger;

        public UpdateEstatelogServiceRequestFactory(IWorkorderService workorderService, ILogger<EstatelogsRepository> repositoryLogger)
        {
            _workorderService = workorderService;
            _repositoryLogger = repositoryLogger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is stored as an int, so the enum is cast for comparison.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.UpdateServiceRequestStatus;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new UpdateServiceRequestConfig(syncConfig);
            var repository = new EstatelogsRepository(config.BaseUrl, config.Token, _repositoryLogger);
            return new UpdateEstatelogServiceRequest(_workorderService, repository, config);
        }
    }
}
