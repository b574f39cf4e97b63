/*
 * Declares an interface with no members, so a type that implements it takes on no obligations.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICreateTimeReportLineDto
{
}
