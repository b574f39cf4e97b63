/*
 * Sends workorder status changes to the Melroro side through the ValbeTra repository. Run asks the
 * workorder service for updates, using a model built from the config's company, source system name
 * and FetchFrom. It passes each update on as an UpdateWorkorderStatusDto and logs one line per
 * workorder. It reports NoChanges when nothing comes back and CompletedWithChanges otherwise.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System.Linq;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    public class ExportMelroroWorkorderStatus : BaseExternalSync
    {
        private readonly IValbeTraRepository _valbeTraRepository;
        private readonly IWorkorderService _workorderService;
        private readonly IExportMelroroWorkorderStatusConfig _config;
        private readonly ILogger _logger;

        public ExportMelroroWorkorderStatus(IValbeTraRepository valbeTraRepository,
            IWorkorderService workorderService, 
            IExportMelroroWorkorderStatusConfig config, 
            ILogger<ExportMelroroWorkorderStatus> logger)
        {
            _valbeTraRepository = valbeTraRepository;
            _workorderService = workorderService;
            _config = config;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            // ToList builds one materialized list, so Any and the loop do not enumerate the
            // service result twice.
            var updates = _workorderService.GetExternalWorkorderUpdates(new ExternalWorkorderUpdatesModel(_config)).ToList();

            if (!updates.Any())
            {
                return NoChanges();
            }

            // Updates go out one at a time; if a call throws, the exception leaves Run, later
            // workorders are not sent and earlier ones stay sent.
            foreach (var workorder in updates)
            {
                _logger.LogInformation("Update workorder status: {WorkorderId} to {WorkorderStatus}", workorder.ExternalReference, workorder.Status);

                _valbeTraRepository.UpdateWorkorderStatus(new UpdateWorkorderStatusDto(workorder));
            }

            return CompletedWithChanges();
        }
    }
}
