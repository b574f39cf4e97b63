/*
 * Supplies the splitting work with its data: source workorders and their time reports, target
 * workorders, lines, quantities, coordinates and overhead articles. It also declares copy
 * operations, three of which return an int, and a call that marks a source time report as split.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ITimeReportSplittingRepository
{
    IEnumerable<ISourceWorkorderDtoResult> GetSourceWorkorders();
    IEnumerable<ISourceTimeReportDtoResult> GetSourceTimeReports(int workorderId);
    IEnumerable<ITargetWorkorderDtoResult> GetAllTargetWorkordersForSplitId(int timeReportSplitId);
    IEnumerable<ITargetWorkorderDtoResult> GetTargetWorkorders(ISourceWorkorderDto sourceWorkorder);
    string GetUnit(int timeReportLineId);
    /// <summary>
    /// CopyGps has two overloads. One takes chosen coordinate ids in an ICopyGpsDto, the other
    /// takes a source and a target tracking id.
    /// </summary>
    void CopyGps(ICopyGpsDto dto);
    void CopyGps(int sourceTrackingId, int targetTrackingId);
    int CopyTracking(ICopyTrackingDto dto);
    int CopyTimeReport(ICopyTimeReportDto dto);
    int CopyTimeReportLine(ICopyTimeReportLineDto dto);
    int GetTrackingId(int timeReportLineId);
    IEnumerable<ITimeReportLineDtoResult> GetTimeReportLines(int timeReportId);
    IEnumerable<ITimeReportLineQuantityDtoResult> GetQuantityForTimeReportLine(int timeReportId);
    /// <summary>
    /// Coordinates for a line depend on both the line id and a splitting id, unlike
    /// GetAllCoordinatesForTracking, which takes only a tracking id.
    /// </summary>
    IEnumerable<ICoordinateDtoResult> GetCoordinatesFromTimeReportLine(int timeReportLineId, int timeReportSplittingId);
    string GetArticleUnitParameter(int timeReportLineId);
    IEnumerable<ICoordinateDtoResult> GetAllCoordinatesForTracking(int trackingId);
    IArticleDtoResult GetArticleForOverhead(string articleNumber, int companyId);
    void SetSourceTimeReportAsSplit(int timeReportId);
    IDictionary<string, int> GetArticleForTimeReportLines(IEnumerable<int> timeReportLineIds);
}
