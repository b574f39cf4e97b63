/*
 * Imports loading receipts as workorders. Receipts are pulled one at a time from IBriterixApi.
 * Each one is wrapped in a WorkorderDynamicMappingModel together with the config and passed to the
 * workorder import service. The run reports changes if at least one import succeeded.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Briterix.BriterixApi;

namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts
{
    public class ImportLoadingReceipts : BaseExternalSync
    {
        private readonly IBriterixApi _briterixApi;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IImportLoadingReceiptsConfig _config;
        private readonly ILogger _logger;

        public ImportLoadingReceipts(IBriterixApi briterixApi, IWorkorderImportService workorderImportService, IImportLoadingReceiptsConfig config, ILogger logger)
        {
            _briterixApi = briterixApi;
            _workorderImportService = workorderImportService;
            _config = config;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("Getting new loading receipts");
            // Lazy sequence: with the file-system source, each file is read inside the loop and
            // moved once the loop advances past it.
            var loadingReceipts = _briterixApi.GetLoadingReceipts();

            var hasChanges = false;

            foreach (var loadingReceipt in loadingReceipts)
            {
                var model = new WorkorderDynamicMappingModel(loadingReceipt, _config);
                var result = _workorderImportService.Import(model);

                if (result.Success)
                    hasChanges |= true;
            }

            if (!hasChanges)
                return NoChanges();

            return CompletedWithChanges();
        }
    }
}
