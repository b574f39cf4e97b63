/*
 * Pushes rearrangement order statuses to the TelvaVio web API. Run queries workorders for the
 * configured company that were modified after the fetch cutoff and are tagged with the
 * "telvavioRearrangement" external system, and exports them as TelvaVio DTOs. It keeps those whose
 * export result calls for a rearrangement status update and sends each one through
 * UpdateRearrangementStatus. It follows the same steps as the order export but uses its own system
 * tag, filter and API call.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.Rearrangement
{
    public class ExportRearrangementSync : BaseExternalSync
    {
        private IWorkorderService _workorderService;
        private ITelvaVioApi _telvaVioApi;
        private IExportOrderConfig _config;
        private readonly ILogger<ExportRearrangementSync> _logger;

        public ExportRearrangementSync(IWorkorderService workorderService,
            ITelvaVioApi telvaVioApi,
            IExportOrderConfig config,
            ILogger<ExportRearrangementSync> logger)
        {
            _workorderService = workorderService;
            _telvaVioApi = telvaVioApi;
            _config = config;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("TelvaVio Export Updates Rearrangement orders started");
            //Gather info about the rearrangement orders
            var queryModel = new TelvaVioWorkorderQueryModel(_config, "telvavioRearrangement");
            // ToList evaluates the export once, so the count, the Any check and the loop all share
            // one result.
            var updatedOrders = _workorderService
                .ExportAs<TelvaVioWorkOrderDto>(new TelvaVioRearrangementExportAsModel(queryModel))
                .Where(order => order.ExportResult.ShouldUpdateRearrangementStatus())
                .ToList();

            _logger.LogTrace(
                $" TelvaVio Export Updates Number of updated rearrangement:{updatedOrders.Count()}");

            if (!updatedOrders.Any())
            {
                return NoChanges();
            }

            foreach (var order in updatedOrders)
            {
                _logger.LogInformation($"Exporting status {order.ExportResult.Status} {order.ExportResult.ExternalReference}");
                // An exception here is not caught, so it stops the loop and leaves the later
                // orders unsent.
                _telvaVioApi.UpdateRearrangementStatus(order.ExportResult);
            }

            return CompletedWithChanges();
        }
    }

}
