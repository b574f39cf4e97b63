/*
 * Holds a named splitting configuration: whether it is active, whether overhead splitting is on
 * with its article number and margin, and whether geofencing is skipped.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class TimeReportSplittingConfigDtoResult : ITimeReportSplittingConfigDtoResult
    {
        public string Name { get; set; }
        public bool Active { get; set; }
        public bool OverheadSplitEnabled { get; set; }
        public string OverheadArticleNumber { get; set; }
        public int OverheadMargin { get; set; }
        public bool SkipGeofencing { get; set; }
    }
}
