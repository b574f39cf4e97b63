/*
 * Splits time reports across workorders. It fetches the source workorders and, for each one, its
 * target workorders and source time reports, then builds a splitter for every report and runs
 * SplitTimeReport. A failure within one source workorder is logged and the loop moves on to the
 * next. The result reports changes if any split returned true.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.TimeReportSplitting;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public class TimeReportSplittingSync : BaseExternalSync
    {
        private readonly ITimeReportSplittingService _timeReportSplittingService;

        private readonly ITimeReportSplitterFactory _timeReportSplitterFactory;

        private readonly ILogger _logger;

        public TimeReportSplittingSync
        (
            ITimeReportSplittingService timeReportSplittingService,
            ITimeReportSplitterFactory timeReportSplitterFactory,
            ILogger logger
        )
        {
            _timeReportSplittingService = timeReportSplittingService;
            _timeReportSplitterFactory = timeReportSplitterFactory;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            var anyChanges = false;

            // The list is built once, so Any and the loop do not enumerate the service result
            // twice.
            var sourceWorkorders = _timeReportSplittingService.GetSourceWorkorders().ToList();

            // With no source workorders the run ends here without logging anything.
            if (!sourceWorkorders.Any()) { return NoChanges(); }

            foreach (var sourceWorkorder in sourceWorkorders)
            {
                try
                {
                    LogHelper.LogInfo($"Processing source workorder: {sourceWorkorder.WorkorderId} with time report splitting id {sourceWorkorder.GroupId}", _logger);

                    var targetWorkorders =
                        _timeReportSplittingService.GetTargetWorkorders(new SourceWorkorderModel(sourceWorkorder))
                            .ToList();

                    if (!targetWorkorders.Any())
                    {
                        LogHelper.LogWarning($"No target workorders found for source workorder: '{sourceWorkorder.WorkorderId}'", _logger);
                        continue;
                    }

                    LogHelper.LogInfo($"Target workorders: {string.Join(", ", targetWorkorders.Select(w => w.WorkorderId))}", _logger);

                    var sourceReports = _timeReportSplittingService.GetSourceTimeReports(sourceWorkorder.WorkorderId).ToList();

                    LogHelper.LogInfo($"Source time reports to split: {string.Join(", ", sourceReports.Select(t => t.TimeReportId))}", _logger);

                    foreach (var sourceReport in sourceReports)
                    {
                        // Because |= always evaluates the right-hand side, every report is split
                        // even after an earlier one has returned true.
                        anyChanges |= _timeReportSplitterFactory.Create(sourceReport, targetWorkorders, sourceWorkorder.Config).SplitTimeReport();
                    }
                }
                catch (Exception e)
                {
                    // An exception stops the remaining reports of this source workorder only;
                    // changes recorded before it stay in anyChanges.
                    _logger.LogError(e, $"Failed to split time report for source workorder:'{sourceWorkorder.WorkorderId}'");
                }
            }

            return anyChanges ? CompletedWithChanges() : NoChanges();
        }
    }
}
