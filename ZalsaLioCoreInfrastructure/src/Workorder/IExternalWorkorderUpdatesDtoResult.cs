/*
 * One workorder row, with its external reference and status, returned by both repository
 * external-update queries.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IExternalWorkorderUpdatesDtoResult
    {
        int WorkorderId { get; }
        string ExternalReference { get; }
        WorkorderStatus Status { get; }
    }
}
