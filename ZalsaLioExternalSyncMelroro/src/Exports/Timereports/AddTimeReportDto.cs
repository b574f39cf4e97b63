/*
 * Wraps a time report and the time-report export settings as the DTO that
 * MelroroDatabaseApiRepository.AddTimeReport inserts. Every property reads through to the two
 * wrapped objects on each access, so nothing is copied at construction.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public class AddTimeReportDto : IAddTimeReportDto
    {
        private readonly ITimeReportModelResult _timeReport;
        private readonly IExportMelroroTimeReportsConfig _config;

        /// <summary>
        /// ExternalReference is converted with ToInt and becomes the int_workorder column of the
        /// inserted time report row.
        /// </summary>
        public int WorkorderId => _timeReport.ExternalReference.ToInt();
        public string? Description => _timeReport.Description;
        /// <summary>
        /// Comes from config Parameter5; AddTimeReport throws when this is null.
        /// </summary>
        public int? SalesmanId => _config.DefaultTimereportSalesmanId;
        public DateTime? Date => _timeReport.Date;
        public string ExternalSystem => _config.ExportAsSystemName;
        public int TimeReportId => _timeReport.Id;

        public AddTimeReportDto(ITimeReportModelResult timeReport, IExportMelroroTimeReportsConfig config)
        {
            _timeReport = timeReport;
            _config = config;
        }
    }
}
