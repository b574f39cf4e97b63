/*
 * Read-through view of a splitting configuration DTO: name, active flag, overhead split switch,
 * overhead article number and margin, and a skip-geofencing flag. Every property reads the wrapped
 * DTO on access, so the view holds no values of its own.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class TimeReportSplittingConfigModelResult : ITimeReportSplittingConfigModelResult
    {
        private readonly ITimeReportSplittingConfigDtoResult _dto;

        public string Name => _dto.Name;
        public bool Active => _dto.Active;
        public bool OverheadSplitEnabled => _dto.OverheadSplitEnabled;
        public string OverheadArticleNumber => _dto.OverheadArticleNumber;
        public int OverheadMargin => _dto.OverheadMargin;
        public bool SkipGeofencing => _dto.SkipGeofencing;

        public TimeReportSplittingConfigModelResult(ITimeReportSplittingConfigDtoResult dto)
        {
            _dto = dto;
        }
    }
}
