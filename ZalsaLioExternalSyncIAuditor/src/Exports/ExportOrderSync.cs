/*
 * Pushes local work order statuses back to iauditor actions. Run builds a query model from the
 * config and has the work order service export the matching orders as MelroroWorkOrderDto through
 * the default mappings. It keeps only orders whose status qualifies, then sends one status update
 * per order through the API client, keyed by the action id the DTO carries.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi;
using ZalsaLio.ExternalSync.IAuditor.Imports;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    public class ExportOrderSync : BaseExternalSync
    {
        private readonly IWorkorderService _workorderService;
        private readonly IAuditorApi _auditorApi;
        private readonly IExportOrderConfig _config;
        private readonly Microsoft.Extensions.Logging.ILogger<IAuditor.Exports.ExportOrderSync> _logger;

        public ExportOrderSync(
            IWorkorderService workorderService,
            IAuditorApi auditorApi,
            IExportOrderConfig config, 
            Microsoft.Extensions.Logging.ILogger<IAuditor.Exports.ExportOrderSync> logger)
        {
            _workorderService = workorderService;
            _auditorApi = auditorApi;
            _config = config;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("IAuditor Export Updates started");

            var queryModel = new AuditorWorkOrderQueryModel(_config);
            var exportAsModel = new AuditorWorkOrderExportAsModel(queryModel);
            // Maps each matched order onto MelroroWorkOrderDto by property name; ToList builds the
            // result once for the count, the emptiness check and the loop.
            var updateWorkorders = _workorderService.ExportAs<MelroroWorkOrderDto>(exportAsModel)
                .Where(order => order.ExportResult.ShouldUpdateStatus())
                .ToList();
            _logger.LogInformation("IAuditor Export Updates Number of updated workorders:{UpdateWorkorderCount}", updateWorkorders.Count());
            if(!updateWorkorders.Any())
            {
                return NoChanges();
            }

            foreach (var workorder in updateWorkorders)
            {
                var updateModel = new UpdateActionStatusModel(workorder.ExportResult);
                // When the update model yields no status, the order is logged and skipped, and the
                // loop goes on with the rest.
                if (string.IsNullOrEmpty(updateModel.Status))
                {
                    _logger.LogWarning("Not exporting {WorkorderId} due to no matching export status", workorder.WorkorderId);
                    continue;
                }

                _logger.LogInformation("Exporting status {Status} melroroId {ExternalReference}",
                    workorder.ExportResult.Status,
                    workorder.ExportResult.ExternalReference);

                _auditorApi.UpdateOrderStatus(updateModel, workorder.ExportResult.ActionId);
            }

            // Reached whenever at least one order passed the filter, even if each one was then
            // skipped above.
            return CompletedWithChanges();
        }
    }

    public class MelroroWorkOrderDto
    {
        public string ActionId { get; set; }
        public int ExternalReference { get; set; }
        public string ExternalSystem { get; set; }
        public int? Status { get; set; }
        public DateTime? Modified { get; set; }
        public int? Company { get; set; }

        /// <summary>
        /// True only for status 0, 1, 2 or 5; a null status never qualifies.
        /// </summary>
        public bool ShouldUpdateStatus()
        {
            return Status == 2 || Status == 5 || Status == 0 || Status == 1;
        }
    }
}
