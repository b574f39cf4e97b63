/*
 * Pushes workorder changes back to Pythagoras errands. Run asks the workorder service for
 * workorders matching PythagorasQueryModel, which PythagorasExportAsModel shapes into
 * PythagorasExport results, and writes each exported errand value through PythagorasApi. For
 * results whose status counts as completed, it then writes a description and moves the errand to
 * the completion phase, in that order.
 */
using System.Linq;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    /// <summary>
    ///     ExternalSync which export status to the external system.
    /// </summary>
    public class ExportWorkroderStatus : BaseExternalSync
    {
        private readonly IWorkorderService _workorderService;
        private readonly PythagorasApi _pythagorasApi;
        private readonly ExportWorkorderConfig _config;

        public ExportWorkroderStatus(IWorkorderService workorderService, PythagorasApi pythagorasApi, ExportWorkorderConfig config)
        {
            _workorderService = workorderService;
            _pythagorasApi = pythagorasApi;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var exportAs = new PythagorasExportAsModel(new PythagorasQueryModel(_config));
            // ToList runs the export once, so the empty check and the loop share one result.
            var workorders = _workorderService.ExportAs<PythagorasExport>(exportAs).ToList();

            if (!workorders.Any())
            {
                return NoChanges();
            }

            foreach (var workorder in workorders)
            {
                // A result with no exported values is skipped whole, so no description or
                // completion is sent for it either.
                if (workorder.ExportResult.ErrandValueMapExport != null)
                {
                    foreach (var errandValue in workorder.ExportResult.ErrandValueMapExport)
                    {
                        _pythagorasApi.SetErrandValue(workorder.ExportResult.Id, errandValue.Key, errandValue.Value.Value);
                    }

                    if (workorder.ExportResult.IsCompleted())
                    {
                        SetDescription(workorder);
                        SetCompletedPhase(workorder);
                    }
                }
            }
            
            // Reported as changed whenever any workorder came back, even if every one was skipped.
            return CompletedWithChanges();
        }

        private void SetCompletedPhase(IExportAsModelResult<PythagorasExport> export)
        {
            // CompletePhaseId is null when Parameter3 is missing or not an integer, which turns
            // off phase completion.
            if (!_config.CompletePhaseId.HasValue)
            {
                return;
            }

            _pythagorasApi.CompleteErrand(export.ExportResult.Id, _config.CompletePhaseId.GetValueOrDefault());
        }

        private void SetDescription(IExportAsModelResult<PythagorasExport> export)
        {
            if (!_config.DescriptionValueTypeId.HasValue)
            {
                return;
            }

            // A null from GetDescription, such as when there is no system comment or time report,
            // becomes the fixed fallback text.
            var description = GetDescription(export) ?? "Beskrivning saknas";
            _pythagorasApi.SetErrandValue(
                export.ExportResult.Id,
                _config.DescriptionValueTypeId.GetValueOrDefault(),
                description
            );

        }

        private string GetDescription(IExportAsModelResult<PythagorasExport> export)
        {
            // Closed uses the latest system comment; the other completed statuses (Completed,
            // ReadyForInvoice, Invoiced) use the last time report's description.
            if (export.ExportResult.WorkorderStatus == ZalsaLio.Core.Types.Enums.WorkorderStatus.Closed)
            {
                return _workorderService.GetLatestSystemComment(export.WorkorderId)?.Comment;
            }

            return _workorderService.GetLastTimeReport(new LastTimeReportModel(export.WorkorderId))?.Description;
        }
    }
}
