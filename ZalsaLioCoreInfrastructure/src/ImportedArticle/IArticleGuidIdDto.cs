/*
 * Looks up an imported article's guid by company id and article number.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedArticle
{
    public interface IArticleGuidIdDto
    {
        int CompanyId { get; }
        string ArticleNumber { get; }
    }
}
