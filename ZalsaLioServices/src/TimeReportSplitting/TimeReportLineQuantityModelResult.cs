/*
 * Snapshot of a line's id, quantity and nullable tracking quantity, copied from its DTO at
 * construction. Unlike TimeReportLineModelResult, it carries no article number.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class TimeReportLineQuantityModelResult : ITimeReportLineQuantityModelResult
    {
        public TimeReportLineQuantityModelResult(ITimeReportLineQuantityDtoResult dto)
        {
            Id = dto.Id;
            Quantity = dto.Quantity;
            TrackingQuantity = dto.TrackingQuantity;
        }

        public int Id { get; }
        public decimal Quantity { get; }
        public decimal? TrackingQuantity { get; }
    }
}
