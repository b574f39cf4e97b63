/*
 * Immutable request to copy one time report into a target workorder. The constructor's first
 * argument becomes SourceTimeReportId and the second becomes TargetWorkorderId.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class CopyTimeReportDto : ICopyTimeReportDto
    {
        public CopyTimeReportDto(int sourceSourceTimeReportId, int targetWorkorderId)
        {
            SourceTimeReportId = sourceSourceTimeReportId;
            TargetWorkorderId = targetWorkorderId;
        }

        public int SourceTimeReportId { get; }
        public int TargetWorkorderId { get; }
    }
}
