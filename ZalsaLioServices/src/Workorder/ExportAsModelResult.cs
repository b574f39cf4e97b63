/*
 * Pairs an export result of type T with the work order it came from; WorkorderId is read from that
 * order's Id on each access.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExportAsModelResult<T> : IExportAsModelResult<T>
    {
        private readonly IWorkorderModelResult _workorder;

        public T ExportResult { get; }
        public int WorkorderId { get { return _workorder.Id; } }

        public ExportAsModelResult(IWorkorderModelResult order, T export)
        {
            _workorder = order;
            ExportResult = export;
        }
    }
}
