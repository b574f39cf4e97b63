/*
 * Pushes workorder status changes to the TelvaVio web API. Run builds a query for the configured
 * company, the FetchFrom cutoff and the "telvavio" external system, and has the workorder service
 * export the matching orders as TelvaVio DTOs. It keeps only those whose export result asks for a
 * status update and sends each one to the API. It reports no changes when nothing qualifies, and
 * completed with changes otherwise.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
    public class ExportOrderSync : BaseExternalSync
    {
        private readonly IWorkorderService _workorderService;
        private readonly ITelvaVioApi _telvaVioApi;
        private readonly IExportOrderConfig _syncOrderConfig;
        private readonly ILogger<ExportOrderSync> _logger;

        public ExportOrderSync(
            IWorkorderService workorderService,
            ITelvaVioApi telvaVioApi,
            IExportOrderConfig syncOrderConfig,
            ILogger<ExportOrderSync> logger)
        {
            _workorderService = workorderService;
            _telvaVioApi = telvaVioApi;
            _syncOrderConfig = syncOrderConfig;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            //Gather info about the order that should be updated in web shop
            var queryModel = new TelvaVioWorkorderQueryModel(_syncOrderConfig, "telvavio");
            // ToList runs the export once, so the count, the emptiness check and the loop below
            // all see the same orders.
            var updatedOrders = _workorderService
                .ExportAs<TelvaVioWorkOrderDto>(new TelvaVioWorkorderExportAsModel(queryModel))
                .Where(order => order.ExportResult.ShouldUpdateStatus())
                .ToList();

            _logger.LogTrace(
                $" TelvaVio Export Updates Number of updated web shop orders : {updatedOrders.Count()}");

            if (!updatedOrders.Any())
            {
                return NoChanges();
            }

            foreach (var order in updatedOrders)
            {
                _logger.LogInformation($"Exporting status {order.ExportResult.Status} {order.ExportResult.UEStatus} {order.ExportResult.ExternalReference}");
                // No exception is caught here, so a failing call ends the run and the later orders
                // in the list are not sent.
                _telvaVioApi.UpdateOrderStatus(order.ExportResult);
            }

            return CompletedWithChanges();
        }
    }
}
