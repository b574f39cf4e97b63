/*
 * Wraps an IExternalWorkorderUpdatesDtoResult as an IExternalWorkorderUpdatesModelResult, exposing
 * the work order id, external reference and status; the constructor only stores the result, and
 * each property reads it when accessed.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderUpdatesModelResult : IExternalWorkorderUpdatesModelResult
    {
        private readonly IExternalWorkorderUpdatesDtoResult _dtoResult;

        public ExternalWorkorderUpdatesModelResult(IExternalWorkorderUpdatesDtoResult dtoResult)
        {
            _dtoResult = dtoResult;
        }

        public int WorkorderId { get { return _dtoResult.WorkorderId; } }

        public string ExternalReference { get { return _dtoResult.ExternalReference; } }

        public WorkorderStatus Status { get { return _dtoResult.Status; } }
    }
}
