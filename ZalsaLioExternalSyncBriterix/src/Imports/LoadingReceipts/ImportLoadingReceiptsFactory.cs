/*
 * Builds the loading-receipt import for sync configs whose resource type is
 * ImportBriterixLoadingReceipts. It shares the injected import service and logger across the
 * imports it creates.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Briterix.BriterixApi;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts
{
    public class ImportLoadingReceiptsFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger _logger;

        public ImportLoadingReceiptsFactory(IWorkorderImportService workorderImportService, ILogger<ImportLoadingReceipts> logger)
        {
            _workorderImportService = workorderImportService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBriterixLoadingReceipts;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportLoadingReceiptsConfig(syncConfig);
            // The import is wired to the file-system source at the configured folder, so receipts
            // come from files, not from the web API.
            return new ImportLoadingReceipts(new BriterixFileSystemApi(config.Path), _workorderImportService, config, _logger);
        }
    }
}
