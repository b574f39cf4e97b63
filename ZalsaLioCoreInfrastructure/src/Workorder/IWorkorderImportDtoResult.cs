/*
 * Adds no members to IImportResult over IWorkorderDtoResult and only gives that closed generic one
 * name.
 */
using ZalsaLio.Core.Types.Import;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IWorkorderImportDtoResult : IImportResult<IWorkorderDtoResult>
    {
    }
}
