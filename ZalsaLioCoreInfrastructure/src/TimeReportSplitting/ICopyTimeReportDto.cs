/*
 * Names a source time report and the target workorder for CopyTimeReport, which returns an int.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICopyTimeReportDto
{
    int SourceTimeReportId { get; }
    int TargetWorkorderId { get; }
}
