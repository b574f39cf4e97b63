/*
 * Contract for one split operation whose boolean result reports the outcome.
 */
namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public interface ITimeReportSplitter
    {
        bool SplitTimeReport();
    }
}
