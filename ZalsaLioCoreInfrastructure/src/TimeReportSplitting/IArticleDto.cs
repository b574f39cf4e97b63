/*
 * Names an article by number and name plus imported number and name, as used by
 * ICopyTimeReportLineDto.OverheadArticle.
 */
namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface IArticleDto
{
    string ArticleNumber { get; }
    string Name { get; } 
    string ImportedArticleNumber { get; }
    string ImportedName { get; }
}
