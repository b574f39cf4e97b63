/*
 * Imports aliases one at a time and deletes all aliases of a company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedArticleAlias
{
    public interface IImportedArticleAliasRepository
    {
         bool Import(IImportedArticleAliasDto dto);
         void DeleteAll(int companyId);
    }
}
