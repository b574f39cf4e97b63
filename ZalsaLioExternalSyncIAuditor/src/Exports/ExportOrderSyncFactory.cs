/*
 * Selects and builds the iauditor status export sync. The host checks AppliesTo against a sync
 * config's resource type and then calls Create. Create wraps the config, opens a web API client
 * with its URL and token, and returns a new ExportOrderSync that shares the injected work order
 * service and logger.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    public class ExportOrderSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ISystemOptions _systemOptions;
        private readonly Microsoft.Extensions.Logging.ILogger<IAuditor.Exports.ExportOrderSync> _logger;

        public ExportOrderSyncFactory(
            IWorkorderService workorderService,
            ISystemOptions systemOptions, Microsoft.Extensions.Logging.ILogger<IAuditor.Exports.ExportOrderSync> logger)
        {
            _workorderService = workorderService;
            _systemOptions = systemOptions;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportIAuditorOrderStatusUpdate;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportOrderConfig(syncConfig);
            // One client per created sync, so each config's own URL and token are used.
            var auditorWebApi = new IAuditorWebApi.AuditorWebApi(config.Url, config.Token);
            return new ExportOrderSync(_workorderService, auditorWebApi, config, _logger);
        }
    }
}
