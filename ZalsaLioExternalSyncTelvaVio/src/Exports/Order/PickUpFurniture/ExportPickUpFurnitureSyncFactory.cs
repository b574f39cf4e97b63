/*
 * Creates pickup-furniture status exports for sync configs whose ResourceType is
 * ExportTelvaVioUpdatestatusPickupFurniture. Create wraps the config in ExportOrderConfig and
 * opens a TelvaVioWebApi with its Url and Token. It hands both to ExportPickUpFurnitureSync along
 * with the shared workorder service and logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.PickUpFurniture
{
    public class ExportPickUpFurnitureSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ILogger<ExportPickUpFurnitureSync> _logger;
        
        public ExportPickUpFurnitureSyncFactory(IWorkorderService workorderService, ILogger<ExportPickUpFurnitureSync> logger)
        {
            _workorderService = workorderService;
            _logger = logger;
        }
        
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportTelvaVioUpdatestatusPickupFurniture;
        
        /// <summary>
        /// Create does not check ResourceType itself, so callers choose the factory with AppliesTo
        /// first; every call builds a new API client.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var exportOrderConfig = new ExportOrderConfig(syncConfig);
            var api = new TelvaVioWebApi(exportOrderConfig.Url, exportOrderConfig.Token);

            return new ExportPickUpFurnitureSync(_workorderService, api, exportOrderConfig, _logger);
        }
    }
}
