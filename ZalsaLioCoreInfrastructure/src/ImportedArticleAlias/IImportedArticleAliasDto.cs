/*
 * Maps an article number to an alias for one customer number in one company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedArticleAlias
{
    public interface IImportedArticleAliasDto
    {
        int CompanyId { get; }
        string CustomerNumber { get; }
        string ArticleNumber { get; }
        string Alias { get; }
        int? NoDelete { get; }
    }
}
