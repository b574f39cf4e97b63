/*
 * Read-only view over an ISourceTimeReportModelResult that exposes its workorder and time report
 * ids through ISourceTimeReportModel. Each property read goes to the wrapped result.
 */
using System.Diagnostics;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    /// <summary>
    /// The debugger display shows the two ids that identify the report.
    /// </summary>
    [DebuggerDisplay("WorkorderId = {WorkorderId}, TimeReportId = {TimeReportId}")]
    public class SourceTimeReportModel : ISourceTimeReportModel
    {
        private readonly ISourceTimeReportModelResult _sourceTimeReportModelResult;

        public SourceTimeReportModel(ISourceTimeReportModelResult sourceTimeReportModelResult)
        {
            _sourceTimeReportModelResult = sourceTimeReportModelResult;
        }
        
        public int WorkorderId => _sourceTimeReportModelResult.WorkorderId;

        public int TimeReportId => _sourceTimeReportModelResult.TimeReportId;
    }
}
