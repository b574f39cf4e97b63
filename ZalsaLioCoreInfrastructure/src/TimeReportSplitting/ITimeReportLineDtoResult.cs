/*
 * A time report line with id, article number and quantities. Every member is settable, so callers
 * may adjust it in place.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ITimeReportLineDtoResult
{
    int Id { get; set; }
    string ArticleNumber { get; set; }
    decimal Quantity { get; set; }
    decimal? TrackingQuantity { get; set; }
}
