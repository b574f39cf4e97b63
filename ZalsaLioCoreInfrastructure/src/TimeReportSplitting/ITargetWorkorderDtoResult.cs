/*
 * Describes one target workorder: group, company, overhead distribution percentage and minimum
 * minutes in zone. ApplyMinimumAfterwards is the only member with a setter.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ITargetWorkorderDtoResult
{
    int GroupId { get; }
    int WorkorderId { get; }
    decimal OverheadDistributionPercentage { get; }
    int WorkorderCompanyId { get; }
    int MinutesRequiredInZoneToRegisterAsWork { get; }
    bool ApplyMinimumAfterwards { get; set; }
}
