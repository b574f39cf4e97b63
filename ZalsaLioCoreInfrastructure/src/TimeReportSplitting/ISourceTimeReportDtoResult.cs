/*
 * A time report id with its nullable workorder id, as GetSourceTimeReports returns.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ISourceTimeReportDtoResult
{
    int? WorkorderId { get; }
    int TimeReportId { get; }
}
