/*
 * Input to SumArticleCategoryHours; the article category is nullable, the workorder is not.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface ISumArticleCategoryTimeDto
    {
        System.Nullable<int> ArticleCategory { get; }
        int WorkorderId { get; }
    }
}
