/*
 * Copies new time reports from the work-order service into the external database. Run builds a
 * query model from the injected config and fetches the reports. It returns NoChanges when there
 * are none, and otherwise inserts each report through the repository. It then reports
 * CompletedWithChanges, unless an insert throws and ends the run with earlier inserts kept.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System.Linq;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public class ExportMelroroTimeReports : BaseExternalSync
    {
        private readonly IValbeTraRepository _valbeTraRepository;
        private readonly IWorkorderService _workorderService;
        private readonly IExportMelroroTimeReportsConfig _config;

        public ExportMelroroTimeReports(IValbeTraRepository valbeTraRepository,
            IWorkorderService workorderService,
            IExportMelroroTimeReportsConfig config)
        {
            _valbeTraRepository = valbeTraRepository;
            _workorderService = workorderService;
            _config = config;
        }

        /// <summary>
        /// Inserts each new time report separately. A missing default salesman makes the first
        /// insert throw before anything is written.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            // Materialised once, so Any and the loop below share one service query.
            var timereports = _workorderService.GetExternalWorkorderNewTimeReports(new ExternalWorkorderNewTimeReportsModel(_config)).ToList();

            if (!timereports.Any())
            {
                return NoChanges();
            }

            foreach (var timereport in timereports)
            {
                // Each DTO receives the same config object the factory also gave this job.
                _valbeTraRepository.AddTimeReport(new AddTimeReportDto(timereport, _config));
            }

            return CompletedWithChanges();
        }
    }
}
