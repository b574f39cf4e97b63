/*
 * Result of GetLastTimeReport; it carries only the report's description text.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface ILastTimeReportDtoResult
    {
        string Description { get; }
    }
}
