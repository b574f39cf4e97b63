/*
 * Links a time report id to its workorder id, which may be null.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class SourceTimeReportDtoResult : ISourceTimeReportDtoResult
    {
        public int? WorkorderId { get; set; }
        public int TimeReportId { get; set; }
    }
}
