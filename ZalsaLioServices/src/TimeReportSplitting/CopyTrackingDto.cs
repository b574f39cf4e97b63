/*
 * Mutable request to copy one tracking record onto a target time report line.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class CopyTrackingDto : ICopyTrackingDto
    {
        public int SourceTrackingId { get; set; }
        public int TargetTimeReportLineId { get; set; }
    }
}
