/*
 * Reports an import outcome through two interfaces: a Success flag and an optional work order
 * result, which may be null.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.Import;

public class WorkorderImportDtoResult : IWorkorderImportDtoResult, IImportResult<IWorkorderDtoResult>
{
    public bool Success { get; set; }

    public IWorkorderDtoResult? Result { get; set; }
}
