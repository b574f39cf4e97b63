/*
 * Reports one salesman import's outcome: its Id, a SalesmanImportStatus and warning text.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Salesman;

public interface ISalesmanImportDtoResult
{
    int Id { get; }
    SalesmanImportStatus ImportStatus { get; }
    string Warning { get; }
}
