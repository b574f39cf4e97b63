/*
 * Pairs a source workorder and its group with the splitting configuration that applies to it. The
 * attribute only affects debugger display.
 */
using System.Diagnostics;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    [DebuggerDisplay("WorkorderId = {WorkorderId}, GroupId = {GroupId}")]
    public class SourceWorkorderDtoResult : ISourceWorkorderDtoResult
    {
        public int WorkorderId { get; set; }
        public int GroupId { get; set; }
        public ITimeReportSplittingConfigDtoResult Config { get; set; }
    }
}
