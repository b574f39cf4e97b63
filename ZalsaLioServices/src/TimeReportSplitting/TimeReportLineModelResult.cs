/*
 * Snapshot of a time report line copied from its DTO in the constructor. It holds the id, article
 * number and quantity, plus a tracking quantity that stays null when the DTO has none.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class TimeReportLineModelResult : ITimeReportLineModelResult
    {
        public TimeReportLineModelResult(ITimeReportLineDtoResult model)
        {
            Id = model.Id;
            ArticleNumber = model.ArticleNumber;
            Quantity = model.Quantity;
            TrackingQuantity = model.TrackingQuantity;
        }

        public int Id { get; }
        public string ArticleNumber { get; }
        public decimal Quantity { get; }
        public decimal? TrackingQuantity { get; }
    }
}
