/*
 * Identifies a source workorder and group, the argument GetTargetWorkorders takes.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ISourceWorkorderDto
{
    int GroupId { get; }
    int WorkorderId { get; }
}
