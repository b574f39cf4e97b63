/*
 * Creates rearrangement status export jobs for configs whose resource type is
 * ExportTelvaVioUpdatestatusRearrangement. It reuses ExportOrderConfig, so these configs carry the
 * API URL in Parameter1, the token in Parameter2 and the company number in the same way as the
 * order export.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.Rearrangement
{

    public class ExportRearrangementSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger<ExportRearrangementSync> _logger;

        public ExportRearrangementSyncFactory(IWorkorderService workorderService, ISystemOptions systemOptions, ILogger<ExportRearrangementSync> logger)
        {
            _workorderService = workorderService;
            _systemOptions = systemOptions;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Only an exact match between the int ResourceType and this enum value returns true.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportTelvaVioUpdatestatusRearrangement;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var exportOrderConfig = new ExportOrderConfig(syncConfig);
            // A fresh API client is built for each job from the config's URL and token.
            var telvaVioApi = new TelvaVioWebApi(exportOrderConfig.Url, exportOrderConfig.Token);
            return new ExportRearrangementSync(_workorderService, telvaVioApi, exportOrderConfig, _logger);
        }
    }

}
