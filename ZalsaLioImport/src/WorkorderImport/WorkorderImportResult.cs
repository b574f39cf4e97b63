/*
 * Wraps a DTO import result. Success is read through on each access, while Result is wrapped in a
 * WorkorderModelResult on first access and that same instance is returned afterwards.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.WorkorderImport;

namespace ZalsaLio.Import.WorkorderImport
{
    public class WorkorderImportResult : IWorkorderImportResult
    {
        private readonly IWorkorderImportDtoResult _importResult;
        private IWorkorderModelResult _result;

        public bool Success => _importResult.Success;

        public IWorkorderModelResult Result => _result ?? (_result = new WorkorderModelResult(_importResult.Result));

        public WorkorderImportResult(IWorkorderImportDtoResult importResult)
        {
            _importResult = importResult;
        }
    }
}
