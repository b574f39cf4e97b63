/*
 * Selected for configurations whose resource type is the inspection order import. Each Create call
 * builds a fresh config, a web API client from its URL and token, and a new ImportOrderSync that
 * shares the injected services.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public class ImportOrderSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IWorkorderService _workorderService;
        private readonly IProjectService _projectService;
        /// <summary>
        /// Typed for ImportOrderSync, so the created syncs log under that category.
        /// </summary>
        private readonly ILogger<IAuditor.Imports.ImportOrderSync> _logger;

        public ImportOrderSyncFactory(IWorkorderImportService workorderImportService, IWorkorderService workorderService, ILogger<ImportOrderSync> logger, IProjectService projectService)
        {
            _workorderImportService = workorderImportService;
            _workorderService = workorderService;
            _logger = logger;
            _projectService = projectService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // The stored resource type is an int, so the enum value is cast before comparing.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportIAuditorOrder;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportOrderSyncConfig(syncConfig);
            // URL and token come from Parameter1 and Parameter2 of the stored configuration.
            var api = new AuditorWebApi(config.Url, config.Token);
            return new ImportOrderSync(_workorderImportService, config, api, _workorderService, _logger, _projectService);
        }
    }
}
