/*
 * Links a source tracking id to a target time report line for CopyTracking, which returns an int.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICopyTrackingDto
{
    int SourceTrackingId { get; }
    int TargetTimeReportLineId { get; }
}
