/*
 * Mutable request to copy a time report line into a target report, with new quantities and an
 * overhead article when one is set.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class CopyTimeReportLineDto : ICopyTimeReportLineDto
    {
        public int SourceTimeReportLineId { get; set; }
        public int TargetTimeReportId { get; set; }
        public decimal Quantity { get; set; }
        public decimal? TrackingQuantity { get; set; }
        public IArticleDto OverheadArticle { get; set; }
    }
}
