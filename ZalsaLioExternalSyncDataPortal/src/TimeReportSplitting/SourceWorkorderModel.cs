/*
 * Read-only adapter over an ISourceWorkorderModelResult that exposes its workorder id, group id
 * and splitting config through ISourceWorkorderModel. Every read is forwarded to the wrapped
 * result.
 */
using System.Diagnostics;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    [DebuggerDisplay("WorkorderId = {WorkorderId}, GroupId = {GroupId}")]
    public class SourceWorkorderModel : ISourceWorkorderModel
    {
        private readonly ISourceWorkorderModelResult _sourceWorkorderModelResult;

        public SourceWorkorderModel(ISourceWorkorderModelResult sourceWorkorderModelResult)
        {
            _sourceWorkorderModelResult = sourceWorkorderModelResult;
        }

        public int WorkorderId => _sourceWorkorderModelResult.WorkorderId;

        public int GroupId => _sourceWorkorderModelResult.GroupId;

        /// <summary>
        /// Returns the wrapped result's config directly, without wrapping it in a model of its own.
        /// </summary>
        public ITimeReportSplittingConfigModelResult Config => _sourceWorkorderModelResult.Config;
    }
}
