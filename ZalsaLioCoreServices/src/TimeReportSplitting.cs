/*
 * Declares the contract for splitting time reports from source workorders into target workorders.
 * Source workorders, each with a splitting config, yield source time reports and their lines.
 * Target workorders come either from a source workorder or from a split id. The Create methods
 * return int ids that feed the next step: time report, then line, then tracking, then GPS points.
 * Coordinates are read as ICoordinateModelResult, with timestamps and tracking ids, but written
 * through the slimmer ICoordinateModel, which holds only the GPS id and position.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.TimeReportSplitting;

public interface IArticleModelResult
{
    string ArticleNumber { get; }
    string Name { get; }
    string ImportedArticleNumber { get; }
    string ImportedName { get; }
}

public interface ICoordinateModelResult
{
    long GpsId { get; }
    decimal Latitude { get; }
    decimal Longitude { get; }
    DateTime Timestamp { get; }
    int? ResourceId { get; }
    int TrackingId { get; }
}

public interface IProcessedTimeReportLineModelResult
{
    int SourceTimeReportId { get; }
    int SourceTimeReportLineId { get; }
    string SourceTimeReportLineArticleNumber { get; }
    int SourceTrackingId { get; }
    decimal Quantity { get; }
    decimal? TrackingQuantity { get; }
    /// <summary>
    /// Maps an int key to a collection of coordinate collections, so each key can hold several
    /// separate groups of points.
    /// </summary>
    IDictionary<int, IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>> CoordinateDictionary { get; }
}

public interface ISourceTimeReportModel
{
}

/// <summary>
/// Lacks Timestamp, ResourceId and TrackingId, so any data written through this type carries
/// position only.
/// </summary>
public interface ICoordinateModel
{
    long GpsId { get; }
    decimal Latitude { get; }
    decimal Longitude { get; }
}

public interface ISourceTimeReportModelResult
{
    int TimeReportId { get; }
    int WorkorderId { get; }
}

public interface ISourceWorkorderModel
{
    int GroupId { get; }
    int WorkorderId { get; }
}

public interface ISourceWorkorderModelResult
{
    int GroupId { get; }
    int WorkorderId { get; }
    ITimeReportSplittingConfigModelResult Config { get; }
}

public interface ITargetWorkorderModelResult
{
    int WorkorderId { get; }
    int GroupId { get; }
    /// <summary>
    /// Each target carries its own percentage, zone-minute threshold and company id, so targets of
    /// one split can be handled differently.
    /// </summary>
    decimal OverheadDistributionPercentage { get; }
    int WorkorderCompanyId { get; }
    int MinutesRequiredInZoneToRegisterAsWork { get; }
    bool ApplyMinimumAfterwards { get; }
}

public interface ITimeReportLineModelResult
{
    int Id { get; }
    string ArticleNumber { get; }
    decimal Quantity { get; }
    decimal? TrackingQuantity { get; }
}

public interface ITimeReportLineQuantityModelResult
{
    int Id { get; }
    decimal Quantity { get; }
    decimal? TrackingQuantity { get; }
}

public interface ITimeReportSplittingConfigModel
{
}

public interface ITimeReportSplittingConfigModelResult
{
    string Name { get; }
    bool Active { get; }
    bool OverheadSplitEnabled { get; }
    string OverheadArticleNumber { get; }
    int OverheadMargin { get; }
    bool SkipGeofencing { get; }
}

public interface ITimeReportSplittingService
{
    IEnumerable<ISourceWorkorderModelResult> GetSourceWorkorders();
    IEnumerable<ISourceTimeReportModelResult> GetSourceTimeReports(int workorderId);
    IEnumerable<ITargetWorkorderModelResult> GetAllTargetWorkordersForSplitId(int timeReportSplitId);
    IEnumerable<ITargetWorkorderModelResult> GetTargetWorkorders(ISourceWorkorderModel sourceWorkorder);
    /// <summary>
    /// Returns a non-nullable int, so a line without tracking cannot be signalled by null.
    /// </summary>
    int GetTrackingId(int timeReportLineId);
    IArticleModelResult GetArticleForOverhead(string articleNumber, int companyId);
    void SetSourceTimeReportAsSplit(int timeReportId);
    IEnumerable<ITimeReportLineModelResult> GetTimeReportLines(int timeReportTimeReportId);
    IEnumerable<ICoordinateModelResult> GetCoordinatesFromTimeReportLine(int timeReportLineId, int timeReportSplittingId);
    int CreateTimeReport(int sourceTimeReportId, int targetWorkorderId);
    /// <summary>
    /// trackingQuantity and overheadArticle default to null, so a plain copy needs only the three
    /// leading arguments. GetArticleForOverhead returns the same IArticleModelResult type this
    /// parameter takes.
    /// </summary>
    int CreateTimeReportLine(int sourceTimeReportLineId, int targetTimeReportId, decimal quantity, decimal? trackingQuantity = null, IArticleModelResult overheadArticle = null);
    int CreateTracking(int sourceTrackingId, int targetTimeReportLineId);
    /// <summary>
    /// This overload writes an explicit coordinate list to a target tracking. The next one takes
    /// only source and target tracking ids, leaving the choice of points to the implementation.
    /// </summary>
    void CreateGps(int targetTrackingId, IEnumerable<ICoordinateModel> coordinateIds);
    void CreateGps(int sourceTrackingId, int targetTrackingId);
    IEnumerable<ITimeReportLineQuantityModelResult> GetQuantityForTimeReportLine(int timeReportId);
    IEnumerable<ICoordinateModelResult> GetAllCoordinatesForTracking(int trackingId);
    /// <summary>
    /// Returns a TimeSpan rather than a number, so callers convert it with TotalSeconds or
    /// TotalMinutes before comparing it with minute or second thresholds.
    /// </summary>
    TimeSpan CalculateSecondsInArea(DateTime entryTime, DateTime exitTime);
    /// <summary>
    /// Takes ICoordinateModel, which has no timestamp, so the distance can depend only on the
    /// positions and their order.
    /// </summary>
    decimal CalculateDistanceInArea(IEnumerable<ICoordinateModel> coordinates);
    string GetUnit(int timeReportLineId);
    /// <summary>
    /// Returns a double while quantities are decimal, so using it for rounding needs a conversion.
    /// </summary>
    double GetArticleUnitPrecision(int timeReportLineId);
}
