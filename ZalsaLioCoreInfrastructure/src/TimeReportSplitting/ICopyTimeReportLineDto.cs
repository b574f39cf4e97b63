/*
 * Input to CopyTimeReportLine: the source line, the target report and the quantities, with
 * TrackingQuantity nullable.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICopyTimeReportLineDto
{
    int SourceTimeReportLineId { get; }
    int TargetTimeReportId { get; }
    decimal Quantity { get; }
    decimal? TrackingQuantity { get; }
    /// <summary>
    /// OverheadArticle is the only settable member, so a caller can attach it after the object
    /// exists.
    /// </summary>
    IArticleDto OverheadArticle { get; set; }
}
