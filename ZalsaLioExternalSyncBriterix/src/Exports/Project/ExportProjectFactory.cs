/*
 * Builds the Briterix project export job for a sync config. The DI constructor takes options and a
 * logger, while the one-argument constructor uses default system options and a no-op logger.
 * Create wraps the config and hands the shared project service, options and logger to each new
 * ExportProject.
 */
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Briterix.BriterixApi;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project
{
    public class ExportProjectFactory : IExternalSyncFactory
    {
        private readonly IProjectService _projectService;
        private readonly ISystemOptions _systemOptions;
        /// <summary>
        /// Typed for ExportProject rather than this factory because it is passed into every created
        /// export.
        /// </summary>
        private readonly ILogger<ExportProject> _logger;

        public ExportProjectFactory(IProjectService projectService, ISystemOptions systemOptions, ILogger<ExportProject> logger)
        {
            _projectService = projectService;
            _systemOptions = systemOptions;
            _logger = logger;
        }

        /// <summary>
        /// Output from exports built through this constructor is discarded.
        /// </summary>
        public ExportProjectFactory(IProjectService projectService)
        {
            _projectService = projectService;
            _systemOptions = new SystemOptions();
            _logger = NullLogger<ExportProject>.Instance;
        }

        /// <summary>
        /// Chosen for sync configs whose ResourceType is 295.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportProjectsBriterix;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Each call reads its own Url and Token, so one factory serves configs pointing at
            // different servers.
            var config = new ExportProjectConfig(syncConfig);
            // A web client is built per sync from that config's address and token.
            return new ExportProject(new BriterixWebApi(config.Url, config.Token), _projectService, _systemOptions, _logger, config);
        }
    }
}
