/*
 * Describes a workorder that time can be split to: its group, company, overhead percentage,
 * minimum minutes in a zone to count as work, and a minimum flag.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class TargetWorkorderDtoResult : ITargetWorkorderDtoResult
    {
        public int GroupId { get; set; }
        public int WorkorderId { get; set; }
        public decimal OverheadDistributionPercentage { get; set; }
        public int WorkorderCompanyId { get; set; }
        public int MinutesRequiredInZoneToRegisterAsWork { get; set; }
        public bool ApplyMinimumAfterwards { get; set; }
    }
}
