/*
 * Read-through view of a source workorder DTO that exposes its group, its workorder id and its
 * splitting configuration.
 */
using System.Diagnostics;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    [DebuggerDisplay("GroupId = {GroupId}, WorkorderId = {WorkorderId}")]
    public class SourceWorkorderModelResult : ISourceWorkorderModelResult
    {
        public SourceWorkorderModelResult(ISourceWorkorderDtoResult sourceWorkorderDtoResult)
        {
            _sourceWorkorderDtoResult = sourceWorkorderDtoResult;
        }

        private readonly ISourceWorkorderDtoResult _sourceWorkorderDtoResult;

        public int GroupId => _sourceWorkorderDtoResult.GroupId;
        public int WorkorderId => _sourceWorkorderDtoResult.WorkorderId;
        /// <summary>
        /// Each read of Config builds a new TimeReportSplittingConfigModelResult around the DTO's
        /// config, so two reads return different but equivalent objects.
        /// </summary>
        public ITimeReportSplittingConfigModelResult Config => new TimeReportSplittingConfigModelResult(_sourceWorkorderDtoResult.Config);
    }
}
