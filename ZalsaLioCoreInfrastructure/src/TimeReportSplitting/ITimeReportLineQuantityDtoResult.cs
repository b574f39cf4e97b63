/*
 * Quantities of one time report line. Only TrackingQuantity can be set after reading.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ITimeReportLineQuantityDtoResult
{
    int Id { get; }
    decimal Quantity { get; }
    decimal? TrackingQuantity { get; set; }
}
