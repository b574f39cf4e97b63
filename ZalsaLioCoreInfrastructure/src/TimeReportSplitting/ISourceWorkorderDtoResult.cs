/*
 * A source workorder and group with its splitting configuration, as GetSourceWorkorders returns.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ISourceWorkorderDtoResult
{
    int WorkorderId { get; }
    int GroupId { get; }
    ITimeReportSplittingConfigDtoResult Config { get; }
}
