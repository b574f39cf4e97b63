/*
 * Holds the same four strings as IArticleDto. The explicit public modifiers match the default
 * accessibility of interface members.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface IArticleDtoResult
{
    public string ArticleNumber { get; }
    public string Name { get; }
    public string ImportedArticleNumber { get; }
    public string ImportedName { get; }
}
