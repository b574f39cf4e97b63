/*
 * A status update that also reports time spent, in minutes, taken from the article-category hours
 * summed by the workorder service.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class MinutesTakenDto : BaseUpdateServiceRequestStatusDto
    {
        private readonly ISumArticleCategoryTimeModelResult _atricleCategorySum;

        /// <summary>
        /// Computed on every read: decimal hours times 60, rounded to whole minutes with banker's
        /// rounding. For example, 1.2575 h gives 75.45, which becomes 75.
        /// </summary>
        public override int? MinutesTaken => (int)Math.Round(_atricleCategorySum.TotalHours * 60M, 0);

        public MinutesTakenDto(ILastTimeReportModelResult lastTimeReportModel, WorkorderStatus status, string externalReference, ISumArticleCategoryTimeModelResult atricleCategorySum, int workorderId)
            : base(lastTimeReportModel, status, externalReference, workorderId)
        {
            _atricleCategorySum = atricleCategorySum;
        }
    }
}
