/*
 * Presents one time report from an ITimeReportDtoResult: its id, description and optional date,
 * plus the external reference, id and status of its work order, each read from the wrapped result
 * on access.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class TimeReportModelResult : ITimeReportModelResult
    {
        private readonly ITimeReportDtoResult _timeReport;

        public string ExternalReference => _timeReport.ExternalReference;

        public string Description => _timeReport.Description;

        /// <summary>
        /// Nullable, so a report without a date passes through as null.
        /// </summary>
        public DateTime? Date => _timeReport.Date;

        public int WorkorderId => _timeReport.WorkorderId;

        public WorkorderStatus WorkorderStatus => _timeReport.WorkorderStatus;

        public int Id => _timeReport.Id;

        public TimeReportModelResult(ITimeReportDtoResult timeReport)
        {
            _timeReport = timeReport;
        }
    }
}
