/*
 * Describes one time report entry with its own Id, description and date, plus the work order's id,
 * status and external reference.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using System;
using Core.Infrastructure.Workorder;
using Core.Types.Enums;

public class TimeReportDtoResult : ITimeReportDtoResult
{
  public string? Description { get; set; }

  public string? ExternalReference { get; set; }

  public DateTime? Date { get; set; }

  public int WorkorderId { get; set; }

  public WorkorderStatus WorkorderStatus { get; set; }

  public int Id { get; set; }
}
