/*
 * Connects the order status export to the sync framework. It accepts configs whose resource type
 * is ExportTelvaVioOrderStatus, and for each one it builds the settings, an API client and the
 * sync job.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
    public class ExportOrderSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger<ExportOrderSync> _logger;

        public ExportOrderSyncFactory(IWorkorderService workorderService, ISystemOptions systemOptions, ILogger<ExportOrderSync> logger)
        {
            _workorderService = workorderService;
            _systemOptions = systemOptions;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is stored as an int, so the enum is cast for the comparison; any other
            // value returns false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportTelvaVioOrderStatus;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var exportOrderConfig = new ExportOrderConfig(syncConfig);
            // The client takes its URL and token from Parameter1 and Parameter2 through
            // ExportOrderConfig, and a new client is made on every Create call.
            var telvaVioApi = new TelvaVioWebApi(exportOrderConfig.Url, exportOrderConfig.Token);
            return new ExportOrderSync(_workorderService, telvaVioApi, exportOrderConfig, _logger);
        }
    }
}
