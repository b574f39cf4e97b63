/*
 * Carries a decimal total of hours, set once through the constructor and read-only after that.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using ZalsaLio.Core.Infrastructure.Workorder;

public class SumArticleCategoryTimeDtoResult : ISumArticleCategoryTimeDtoResult
{
  public SumArticleCategoryTimeDtoResult(decimal totalHours)
  {
    TotalHours = totalHours;
  }

  public decimal TotalHours { get; }
}
