/*
 * Imports Pythagoras errands as workorders. Run fetches errands from FetchFrom. For each errand
 * that passes the must-have and ignore restrictions, it imports a workorder through
 * ErrandDynamicMappingModel, writes the new workorder id back into an errand value when
 * configured, and uploads the errand's documents to the workorder through the Melroro client. The
 * result reports changes when at least one errand was imported.
 */
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Import.Errand
{
    public class ImportErrands : BaseExternalSync
    {
        private readonly IPythagorasApi _pythagorasApi;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly ImportErrandsConfig _config;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<ImportErrands> _logger;

        public ImportErrands(IPythagorasApi pythagorasApi, IValbeTraClient valbeTraClient, ImportErrandsConfig config, IWorkorderImportService workorderImportService, ILogger<ImportErrands> logger)
        {
            _pythagorasApi = pythagorasApi;
            _valbeTraClient = valbeTraClient;
            _config = config;
            _workorderImportService = workorderImportService;
            _logger = logger;
        }


        public override IExternalSyncResult Run()
        {
            var errands = _pythagorasApi.Errands(_config.FetchFrom).ToList();
            if (!errands.Any())
            {
                return NoChanges();
            }

            // The count covers every fetched errand, including those that IsValid later rejects.
            _logger.LogInformation("Pythagoras: Import {Errands} new errands", errands.Count());

            // ImportErrand is called before the ||, so every errand is imported; written as
            // current || ImportErrand(errand), the calls would stop after the first success.
            // Example: results false, true, false give true.
            var hasChanges = errands.Aggregate(false, (current, errand) => ImportErrand(errand) || current);

            return Completed(hasChanges);
        }

        private bool ImportErrand(ErrandDataInfo errand)
        {
            if (!IsValid(errand))
            {
                return false;
            }

            var mapping = new ErrandDynamicMappingModel(_config, errand);

            // Import errand.
            var importResult = _workorderImportService.Import(mapping);
            // On a failed import, nothing is written back or uploaded and the errand does not
            // count as a change.
            if (!importResult.Success)
            {
                return false;
            }

            // Set external references.
            if (_config.ExternalAONumberValueTypeId > 0)
            {
                _pythagorasApi.SetErrandValue(
                    errand.Id,
                    _config.ExternalAONumberValueTypeId,
                    importResult.Result.Id.ToString()
                );
            }

            _logger.LogInformation("Pythagoras: {ErrandId} imported as {WorkorderId}", errand.Id, importResult.Result.Id);

            // Runs after the write-back. An exception from the upload leaves Run, so errands later
            // in the list are not handled in this run.
            UploadFiles(errand, importResult);

            return true;
        }

        /// <summary>
        /// Every must-have key must be in the errand's value map with a non-null value whose
        /// SearchableValue equals one of the listed values; after that, any ignore key present with
        /// a matching value rejects the errand. Example: must-have 12=A;B accepts SearchableValue B
        /// for key 12 and rejects C or a missing key.
        /// </summary>
        private bool IsValid(ErrandDataInfo errand)
        {
            foreach (var item in _config.MustHaveRestrictions)
            {
                if (!errand.ErrandValueMap.TryGetValue(item.Key, out var errandValue))
                {
                    return false;
                }

                if (item.Value == null)
                {
                    return false;
                }

                // Validate the value exists
                if (errandValue == null)
                {
                    _logger.LogError($"Invalid errand from Pythagoras, errand id {errand.Id}.");
                    return false;
                }

                // And validate the value of the value
                if (item.Value.All(x => x != errandValue.SearchableValue))
                {
                    return false;
                }
            }

            foreach (var item in _config.IgnoreRestrictions)
            {
                if (errand.ErrandValueMap.TryGetValue(item.Key, out var errandValue) && errandValue != null)
                {
                    if (item.Value.Any(x => x == errandValue.SearchableValue))
                    {
                        return false;
                    }
                }
            }


            return true;
        }

        private void UploadFiles(ErrandDataInfo errand, IWorkorderImportResult importResult)
        {
            // ToList downloads every document into memory before the upload, so all files go in
            // one FilesUpload call.
            var files = _pythagorasApi.ErrandDocuments(errand.Id)
                .Select(document =>
                {
                    return new Melroro.ApiClient.Model.FilesUploadRequest(
                        new MemoryStream(_pythagorasApi.DocumentFile(document.DocumentFileId)),
                        document.Name
                    );
                })
                .ToList();

            if (!files.Any())
            {
                // No files to upload
                return;
            }

            _logger.LogInformation("Pythagoras: Upload {Files} to {WorkorderId}", string.Join(", ", files.Select(x => x.Filename)), importResult.Result.Id);

            // The async upload is waited on synchronously before ThrowIfFailed checks the
            // response.
            _valbeTraClient.Workorder.FilesUpload(
                importResult.Result.Id,
                _config.MelroroFilePath,
                true,
                files
            )
                .GetAwaiter().GetResult().ThrowIfFailed();
        }
    }
}
