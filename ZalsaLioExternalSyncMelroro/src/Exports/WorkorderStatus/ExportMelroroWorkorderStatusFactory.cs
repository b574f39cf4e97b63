/*
 * Builds the workorder-status export job for sync configs whose ResourceType matches
 * ExportMelroroWorkorderStatus. Create wraps the raw config in ExportMelroroWorkorderStatusConfig
 * and gets a repository for its Api, Username and Password from the repository factory. It passes
 * that repository, the injected workorder service and the typed logger to a new
 * ExportMelroroWorkorderStatus, so each call yields a fresh job with its own repository.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    public class ExportMelroroWorkorderStatusFactory : IExternalSyncFactory
    {
        private readonly IValbeTraRepositoryFactory _valbeTraRepositoryFactory;
        private readonly IWorkorderService _workorderService;
        /// <summary>
        /// The logger is typed to the job class rather than the factory, so lines the job writes
        /// carry the job's log category.
        /// </summary>
        private readonly ILogger<ExportMelroroWorkorderStatus> _logger;

        public ExportMelroroWorkorderStatusFactory(IValbeTraRepositoryFactory valbeTraRepositoryFactory, 
            IWorkorderService workorderService, ILogger<ExportMelroroWorkorderStatus> logger)
        {
            _valbeTraRepositoryFactory = valbeTraRepositoryFactory;
            _workorderService = workorderService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
            externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportMelroroWorkorderStatus;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportMelroroWorkorderStatusConfig(syncConfig);

            return new ExportMelroroWorkorderStatus(_valbeTraRepositoryFactory.Create(config.Api, config.Username, config.Password), 
                _workorderService, 
                config,
                _logger);
        }
    }
}
