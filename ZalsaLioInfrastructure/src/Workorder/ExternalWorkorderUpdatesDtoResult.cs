/*
 * Carries one status update for an externally referenced work order. The status is non-nullable,
 * so it defaults to zero.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.Enums;

public class ExternalWorkorderUpdatesDtoResult : IExternalWorkorderUpdatesDtoResult
{
  public string? ExternalReference { get; set; }

  public WorkorderStatus Status { get; set; }

  public int WorkorderId { get; set; }
}
