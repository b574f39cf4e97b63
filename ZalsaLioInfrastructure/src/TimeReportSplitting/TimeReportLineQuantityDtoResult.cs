/*
 * Holds a line id with its quantity and its optional tracking quantity, with no logic of its own.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class TimeReportLineQuantityDtoResult : ITimeReportLineQuantityDtoResult
    {
        public int Id { get; set; }
        public decimal Quantity { get; set; }
        public decimal? TrackingQuantity { get; set; }
    }
}
