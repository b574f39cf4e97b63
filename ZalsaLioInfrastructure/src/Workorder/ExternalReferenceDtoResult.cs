/*
 * Pairs a work order id with its external reference and a non-nullable status that defaults to
 * zero.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using Core.Infrastructure.Workorder;
using Core.Types.Enums;

public class ExternalReferenceDtoResult : IExternalReferenceDtoResult
{
  public int WorkorderId { get; set; }

  public string? ExternalReference { get; set; }

  public WorkorderStatus Status { get; set; }
}
