/*
 * Factory and runner for importing Hantverksdata work orders, plus their config. Create
 * authenticates and, when Parameter6 holds a number, switches the session to that subdivision
 * before building the API client. Run fetches work orders from FetchFrom and wraps each one in
 * HantverksdataWorkOrderDynamicMappingModel before passing it to the import service. It reports
 * changes only when at least one import succeeds.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public class ImportWorkOrderSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportWorkOrderSync> _logger;

        public ImportWorkOrderSyncFactory(IWorkorderImportService workorderImportService, ILogger<ImportWorkOrderSync> logger)
        {
            _workorderImportService = workorderImportService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ESyncRessourceType.Workorders_Import_Hantverksdata;
        }

        /// <summary>
        /// Authentication runs here, eagerly, so failures surface from Create rather than Run.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportWorkorderSyncConfig(syncConfig);

            var authApi = new HantverksdataAuthApi(config.AuthUrl);
            var authenticateUser = authApi.Authenticate(config.UserName, config.Password);
            if (config.SubdivisionId != null)
            {
                // The token from the subdivision switch replaces the first one, so the client
                // below works within that subdivision.
                authenticateUser = authApi.ChangeSubdivision(authenticateUser, config.SubdivisionId.Value);
            }

            var customerApi = new HantverksdataApiClient(config.BaseUrl, authenticateUser.Token);
            
            
            return new ImportWorkOrderSync(config, customerApi, _workorderImportService, _logger);
        }
    }

    public class ImportWorkOrderSync : BaseExternalSync
    {
        private readonly IImportWorkorderSyncConfig _config;
        private readonly IHantverksdataApi _hantverksdataApi;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportWorkOrderSync> _logger;

        public ImportWorkOrderSync(
            IImportWorkorderSyncConfig config,
            IHantverksdataApi hantverksdataApi,
            IWorkorderImportService workorderImportService,
            ILogger<ImportWorkOrderSync> logger)
        {
            _config = config;
            _hantverksdataApi = hantverksdataApi;
            _workorderImportService = workorderImportService;
            _logger = logger;
        }
        
        public override IExternalSyncResult Run()
        {
            var fetchFrom = _config.FetchFrom;

            // FetchFrom is passed to the API unchanged.
            var workorders = _hantverksdataApi.GetWorkOrders(fetchFrom).ToList();

            _logger.LogTrace("Hantverksdata Import Updates Number of fetched workorders {numberOfWorkorders}", workorders.Count);
            if (!workorders.Any())
            {
                return NoChanges();
            }

            // Set to true once and never cleared; the import call sits on its own line, so every
            // work order is imported even after the flag is true.
            var hasBeenSomeWorkDone = false;
            foreach (var workorder in workorders)
            {
                var workorderInserted = ImportWorkOrders(workorder);
                hasBeenSomeWorkDone = workorderInserted || hasBeenSomeWorkDone;
            }

            // For example, three fetched orders that all fail to import give NoChanges, even
            // though imports were attempted.
            if (!hasBeenSomeWorkDone)
            {
                return NoChanges();
            }

            return CompletedWithChanges();
        }

        /// <summary>
        /// A failed import (Success false) is logged and yields false; an exception thrown by
        /// Import is not caught and ends Run.
        /// </summary>
        private bool ImportWorkOrders(ImportedWorkorderDto workorder)
        {
            var genericWorkorderModel = new HantverksdataWorkOrderDynamicMappingModel(workorder, _config);
            var importResult = _workorderImportService.Import(genericWorkorderModel);
            
            if (importResult.Success)
            {
                return true;
            }

            _logger.LogWarning("Ext ref {workorder.OrderNumber} is not saved to db",
                workorder.OrderNumber);

            return false;
        }
    }

    /// <summary>
    /// Parameter6 here means a subdivision, whereas the salesman config reads it as EntreCompanyId.
    /// </summary>
    public class ImportWorkorderSyncConfig : BaseExternalSyncConfig, IImportWorkorderSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportWorkorderSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string UserName => _syncConfig.Parameter1;
        public string Password => _syncConfig.Parameter2;
        public string AuthUrl => _syncConfig.Parameter3;
        public string BaseUrl => _syncConfig.Parameter5;

        /// <summary>
        /// Kept as a string; the mapping model parses it to an int each time the office mapping
        /// runs.
        /// </summary>
        public string Office => _syncConfig.Parameter4;

        /// <summary>
        /// A null Company becomes 0.
        /// </summary>
        public int Company => _syncConfig.Company.GetValueOrDefault();

        /// <summary>
        /// "12" gives 12, while an empty or non-numeric value gives null, which means no
        /// subdivision switch.
        /// </summary>
        public int? SubdivisionId => int.TryParse(_syncConfig.Parameter6, out var subdivisionId) ? subdivisionId : (int?)null;
    }
}
