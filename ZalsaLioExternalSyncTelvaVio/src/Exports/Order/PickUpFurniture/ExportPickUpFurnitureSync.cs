/*
 * Sends pickup-furniture work order statuses to TelvaVio. Run builds a query from the export
 * config under the "telvavioPickUpFurniture" key. It has the workorder service export matching
 * orders as TelvaVioWorkOrderDto through the pickup-furniture export model, keeps those whose
 * ExportResult reports a pending status update, and passes each result to the API in turn.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.PickUpFurniture
{
    public class ExportPickUpFurnitureSync : BaseExternalSync
    {
        private readonly IWorkorderService _workorderService;
        private readonly ITelvaVioApi _telvaVioApi;
        private readonly IExportOrderConfig _config;
        private readonly ILogger<ExportPickUpFurnitureSync> _logger;

        public ExportPickUpFurnitureSync(IWorkorderService workorderService, ITelvaVioApi telvaVioApi, IExportOrderConfig config, ILogger<ExportPickUpFurnitureSync> logger)
        {
            _workorderService = workorderService;
            _telvaVioApi = telvaVioApi;
            _config = config;
            _logger = logger;
        }
        
        public override IExternalSyncResult Run()
        {
            _logger.LogInformation($"TelvaVio Export Updates pickupfurniture orders started");
            var query = new TelvaVioWorkorderQueryModel(_config, "telvavioPickUpFurniture");
            // ToList materializes the filtered orders once, so the logged count, the Any check and
            // the loop all see the same set.
            var pickupfurnitures = _workorderService.ExportAs<TelvaVioWorkOrderDto>(new TelvaVioPickupFurnitureExportAsModel(query)).Where(order => order.ExportResult.ShouldUpdatePickUpFurnitureStatus()).ToList();
            _logger.LogTrace($" TelvaVio Export Updates Number of updated pickupfurniture:{pickupfurnitures.Count}");

            if (!pickupfurnitures.Any())
            {
                return NoChanges();
            }

            // An exception from the API call leaves Run at that order, so orders sent before it
            // stay sent and CompletedWithChanges is not returned.
            foreach (var pickupfurniture in pickupfurnitures)
            {
                _logger.LogInformation($"Exporting status {pickupfurniture.ExportResult.Status} {pickupfurniture.ExportResult.UEStatus} {pickupfurniture.ExportResult.ExternalReference}");
                _telvaVioApi.UpdatePickupFurnitureStatus(pickupfurniture.ExportResult);
            }

            return CompletedWithChanges();
        }
    }
}
