/*
 * Describes a time report to create on a target workorder from a source time report. Both ids are
 * fixed at construction, and lines are added to TimeReportLines afterward.
 */
using System.Collections.Generic;
using System.Diagnostics;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    [DebuggerDisplay("SourceTimeReportId = {SourceTimeReportId}, TargetWorkorderId = {TargetWorkorderId}, TimeReportLines.Count = {TimeReportLines.Count}")]
    public class TimeReportCreateModel
    {
        public int SourceTimeReportId { get; }
        public int TargetWorkorderId { get; }
        public IList<TimeReportLineCreateModel> TimeReportLines { get; }

        public TimeReportCreateModel(int sourceTimeReportId, int targetWorkorderId)
        {
            SourceTimeReportId = sourceTimeReportId;
            TargetWorkorderId = targetWorkorderId;
            // The list starts empty so that callers can add lines. The property has no setter, so
            // the list itself cannot be replaced.
            TimeReportLines = new List<TimeReportLineCreateModel>();
        }
    }
}
