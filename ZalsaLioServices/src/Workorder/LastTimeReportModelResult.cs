/*
 * Exposes the description of an ILastTimeReportDtoResult as an ILastTimeReportModelResult.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class LastTimeReportModelResult : ILastTimeReportModelResult
    {
        private readonly ILastTimeReportDtoResult _dtoResult;

        /// <summary>
        /// The null-conditional read makes Description null, instead of throwing, when no result
        /// was given.
        /// </summary>
        public string Description { get { return _dtoResult?.Description; } }

        public LastTimeReportModelResult(ILastTimeReportDtoResult dtoResult)
        {
            _dtoResult = dtoResult;
        }
    }
}
