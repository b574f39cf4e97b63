/*
 * Builds ImportOrderSync instances for sync configurations whose ResourceType is IMPORT_ORDERS.
 * Each Create call wraps the raw config in ImportOrdersConfig and opens a TelvaVioWebApi from its
 * Url and Token. It then passes the injected import service and logger to the new sync.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public class ImportedOrderSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportOrderSync> _logger;
        public ImportedOrderSyncFactory(IWorkorderImportService workorderImportService, ILogger<ImportOrderSync> logger)
        {
            _workorderImportService = workorderImportService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is compared with the enum's integer value, and any other type makes
            // this factory decline the config.
            return externalSyncConfig.ResourceType == (int) ExternalSyncType.IMPORT_ORDERS;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // A new config and API client are built on each call, so separate syncs share no API
            // client.
            var config = new ImportOrdersConfig(syncConfig);
            var telvavioWebApi = new TelvaVioWebApi(config.Url, config.Token);
            return new ImportOrderSync(_workorderImportService, config, telvavioWebApi, _logger);
        }
    }
}
