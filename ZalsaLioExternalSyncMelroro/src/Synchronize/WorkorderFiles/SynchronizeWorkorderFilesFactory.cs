/*
 * Selects and builds the workorder file sync. AppliesTo accepts a configuration only when its
 * ResourceType equals the ImportRekylWorkorderFiles value. Create reads the configuration into
 * ImportWorkorderFilesConfig and wires a SynchronizeWorkorderFiles with two repositories built
 * from the internal and external address and credentials.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderFiles
{
    public class SynchronizeWorkorderFilesFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ILogger _logger;

        public SynchronizeWorkorderFilesFactory(IWorkorderService workorderService, ILogger<SynchronizeWorkorderFiles> logger)
        {
            _workorderService = workorderService;

            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportRekylWorkorderFiles;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportWorkorderFilesConfig(syncConfig);
            // Every Create call builds a new pair of repositories, and the first one passed to
            // SynchronizeWorkorderFiles becomes the internal side.
            var ownRepository = new ValbeTraRepository(config.InternalApi, config.InternalUsername, config.InternalPassword, _logger);
            var externalRepository = new ValbeTraRepository(config.ExternalApi, config.ExternalUsername, config.ExternalPassword, _logger);

            return new SynchronizeWorkorderFiles(ownRepository, externalRepository, _workorderService, config, _logger);
        }
    }
}
