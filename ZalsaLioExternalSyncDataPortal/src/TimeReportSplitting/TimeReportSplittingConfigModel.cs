/*
 * Gives a read-only view over a config result. Each property reads through to the wrapped object
 * when it is accessed, so later changes to that object show through, and a null wrapped object
 * makes every property throw NullReferenceException.
 */
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public class TimeReportSplittingConfigModel : ITimeReportSplittingConfigModel
    {
        private ITimeReportSplittingConfigModelResult _configModel;

        public string Name => _configModel.Name;

        public bool Active => _configModel.Active;

        public bool OverheadSplitEnabled => _configModel.OverheadSplitEnabled;

        public string OverheadArticleNumber => _configModel.OverheadArticleNumber;

        public int OverheadMargin => _configModel.OverheadMargin;

        public bool SkipGeofencing => _configModel.SkipGeofencing;

        public TimeReportSplittingConfigModel(ITimeReportSplittingConfigModelResult configModel)
        {
            _configModel = configModel;
        }
    }
}
