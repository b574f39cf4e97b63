/*
 * Per-split settings: name, active flag, overhead split switch, overhead article number, int
 * margin, and a flag to skip geofencing.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ITimeReportSplittingConfigDtoResult
{
    string Name { get; }
    bool Active { get; }
    bool OverheadSplitEnabled { get; }
    string OverheadArticleNumber { get; }
    int OverheadMargin { get; }
    bool SkipGeofencing { get; }
}
