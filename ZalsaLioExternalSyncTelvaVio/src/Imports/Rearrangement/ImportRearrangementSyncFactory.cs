/*
 * Creates ImportRearrangementSync instances for sync configurations whose ResourceType is
 * IMPORT_REARRANGEMENT. Each instance gets a new ImportOrdersConfig and a TelvaVioWebApi opened
 * with that config's Url and Token.
 */
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;
using ZalsaLio.Core.Types.Enums;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class ImportRearrangementSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportRearrangementSync> _logger;
        public ImportRearrangementSyncFactory(IWorkorderImportService workorderImportService, IWorkorderService workorderService, ILogger<ImportRearrangementSync> logger)
        {
            _workorderImportService = workorderImportService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Only IMPORT_REARRANGEMENT matches here. The order factory matches IMPORT_ORDERS, so
            // the two factories pick different configs.
            return externalSyncConfig.ResourceType == (int) ExternalSyncType.IMPORT_REARRANGEMENT;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Rearrangement syncs reuse the import-orders config type. They therefore read their
            // connection and company settings the same way order syncs do.
            var config = new ImportOrdersConfig(syncConfig);
            var telvavioWebApi = new TelvaVioWebApi(config.Url, config.Token);
            return new ImportRearrangementSync(_workorderImportService, config, telvavioWebApi, _logger);
        }
    }
}
