/*
 * Exposes the TotalHours of an ISumArticleCategoryTimeDtoResult as a decimal, read from the
 * wrapped result on each access.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class SumArticleCategoryTimeModelResult : ISumArticleCategoryTimeModelResult
    {
        private readonly ISumArticleCategoryTimeDtoResult _sum;

        public SumArticleCategoryTimeModelResult(ISumArticleCategoryTimeDtoResult sum)
        {
            _sum = sum;
        }

        public decimal TotalHours => _sum.TotalHours;
    }
}
