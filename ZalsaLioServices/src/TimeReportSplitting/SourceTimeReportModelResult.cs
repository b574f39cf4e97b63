/*
 * Read-through view of a source time report DTO that exposes its id and workorder id.
 */
using System.Diagnostics;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    [DebuggerDisplay("TimeReportId = {TimeReportId}, WorkorderId = {WorkorderId}")]
    public class SourceTimeReportModelResult : ISourceTimeReportModelResult
    {
        public SourceTimeReportModelResult(ISourceTimeReportDtoResult sourceTimeReportDtoResult)
        {
            _sourceTimeReportDtoResult = sourceTimeReportDtoResult;
        }

        private readonly ISourceTimeReportDtoResult _sourceTimeReportDtoResult;

        public int TimeReportId => _sourceTimeReportDtoResult.TimeReportId;
        /// <summary>
        /// GetValueOrDefault turns a missing workorder id into 0, so callers cannot tell a null
        /// from a real 0 here.
        /// </summary>
        public int WorkorderId => _sourceTimeReportDtoResult.WorkorderId.GetValueOrDefault();
    }
}
