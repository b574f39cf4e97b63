/*
 * Settable outcome of importing one salesman: the row id, its import status and an optional
 * warning text.
 */
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Infrastructure.Salesman;

public class SalesmanImportDtoResult : ISalesmanImportDtoResult
{
    public int Id { get; set; }
    public SalesmanImportStatus ImportStatus { get; set; }
    public string? Warning { get; set; }
}
