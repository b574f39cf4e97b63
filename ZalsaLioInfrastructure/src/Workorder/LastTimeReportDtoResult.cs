/*
 * Holds only a time report's description text, which may be null.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using Core.Infrastructure.Workorder;

public class LastTimeReportDtoResult : ILastTimeReportDtoResult
{
  public string? Description { get; set; }
}
