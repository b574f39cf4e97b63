/*
 * Result of SumArticleCategoryHours: the summed hours as a decimal total.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface ISumArticleCategoryTimeDtoResult
    {
        decimal TotalHours { get; }
    }
}
