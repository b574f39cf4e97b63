/*
 * Input to GetLastTimeReport, which picks the workorder by its numeric identifier.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface ILastTimeReportDto
    {
        int WorkorderId { get; }
    }
}
