/*
 * Maps a workorder id to its external reference and a non-nullable WorkorderStatus.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Workorder;

public interface IExternalReferenceDtoResult
{
    int WorkorderId { get; }
    string ExternalReference { get; }
    WorkorderStatus Status { get; }
}
