/*
 * Copies workorder files in both directions between two repositories of the same type, one
 * internal and one external, for workorders that map an internal WorkorderId to an
 * ExternalReference. Run fetches the files that are new since the configured FetchFrom on both
 * sides and looks up the workorder mappings once. For each mapped workorder with new files, it
 * lists what the target already holds. It then uploads only the files whose path is absent there
 * and matches no exclusion pattern. Failures are logged and caught per workorder and per file, so
 * one bad transfer does not stop the rest, and Run reports whether at least one upload completed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderFiles
{
    public class SynchronizeWorkorderFiles : BaseExternalSync
    {
        /// <summary>
        /// Both repository fields share a type, and only the constructor argument order decides
        /// which one is internal, so swapping the arguments reverses every copy direction.
        /// </summary>
        private readonly IValbeTraRepository _internalValbeTraRepository;
        private readonly IValbeTraRepository _externalValbeTraRepository;
        private readonly IWorkorderService _workorderService;
        private readonly IImportWorkorderFilesConfig _config;

        private readonly ILogger _logger;

        public SynchronizeWorkorderFiles(IValbeTraRepository internalValbeTraRepository,
            IValbeTraRepository externalValbeTraRepository,
            IWorkorderService workorderService,
            IImportWorkorderFilesConfig config,
            ILogger logger)
        {
            this._internalValbeTraRepository = internalValbeTraRepository;
            this._externalValbeTraRepository = externalValbeTraRepository;
            this._workorderService = workorderService;
            this._config = config;

            this._logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            var internalFiles = _internalValbeTraRepository.GetNewWorkorderFiles(_config.FetchFrom).ToList();
            var externalFiles = _externalValbeTraRepository.GetNewWorkorderFiles(_config.FetchFrom).ToList();

            // Returns before the mapping lookup when neither side has new files.
            if (!internalFiles.Any() && !externalFiles.Any()) return NoChanges();

            // ExternalReference is passed through Convert.ToInt32 wherever the external side is
            // addressed, so mapped references must be integer strings.
            var mappedWorkorders = _workorderService.GetExternalReferences(new ExternalReferencesModel(_config)).ToList();

            var hasChanged = false;

            // upload internal files to external system with ResourceId = ExternalReference.ExternalReference
            foreach (var externalReference in mappedWorkorders.Where(x => internalFiles.Any(file => file.ResourceId == x.WorkorderId)))
            {
                // The upload call sits left of || so it runs for every workorder; with hasChanged
                // first, short-circuiting would skip all uploads after the first change.
                hasChanged = UploadInternalFilesToExternalSystem(externalReference, internalFiles) || hasChanged;
            }

            // upload external files to internal system with ResourceId = ExternalReference.WorkorderId
            foreach (var externalReference in mappedWorkorders.Where(x => externalFiles.Any(file => file.ResourceId == Convert.ToInt32(x.ExternalReference))))
            {
                hasChanged = UploadExternalFilesToInternalSystem(externalReference, externalFiles) || hasChanged;
            }

            return Completed(hasChanged);
        }

        private bool UploadInternalFilesToExternalSystem(IExternalReferenceModelResult externalReference, IEnumerable<FileInfoResponse> files)
        {
            try
            {
                // A file counts as already present only if its path matches exactly somewhere in
                // the target folder tree; size and modification time are not compared.
                var existingFiles = _externalValbeTraRepository.GetWorkorderFiles(Convert.ToInt32(externalReference.ExternalReference)).FlattenFilesPath();
                var hasChanged = false;

                // Exclusion is a case-sensitive substring test, e.g. the pattern "tmp" skips
                // "/docs/tmp/a.pdf".
                foreach (var file in files.Where(x => x.ResourceId == externalReference.WorkorderId)
                                          .Where(x => !existingFiles.Contains(x.Path))
                                          .Where(x => !_config.ExcludeInternalFilePatterns.Any(pattern => x.Path.Contains(pattern)))
                                          .ToList())
                {
                    hasChanged = UploadInternalFileToExternalSystem(externalReference, file) || hasChanged;
                }

                return hasChanged;
            }
            catch (Exception ex)
            {
                // Catching here turns a failure to list the target files into no change for this
                // workorder alone.
                _logger.LogError(ex, ex.Message);
            }

            return false;
        }

        private bool UploadInternalFileToExternalSystem(IExternalReferenceModelResult externalReference, FileInfoResponse file)
        {
            try
            {
                // The file keeps its path on the target side, which lets the existence check on
                // the next run stop it from being uploaded again.
                var data = _internalValbeTraRepository.DownloadFile(externalReference.WorkorderId, file.Path);
                _externalValbeTraRepository.UploadFile(Convert.ToInt32(externalReference.ExternalReference), file.Path, data);

                return true;
            }
            catch (Exception ex)
            {
                // A failed file returns false, but the caller's loop goes on with the workorder's
                // remaining files.
                _logger.LogError(ex, ex.Message);
                return false;
            }
        }

        private bool UploadExternalFilesToInternalSystem(IExternalReferenceModelResult externalReference, IEnumerable<FileInfoResponse> files)
        {
            try
            {
                // Mirrors the internal-to-external path, with the two repositories swapped and
                // with WorkorderId and ExternalReference in each other's roles.
                var existingFiles = _internalValbeTraRepository.GetWorkorderFiles(externalReference.WorkorderId).FlattenFilesPath();
                var hasChanged = false;

                foreach (var file in files.Where(x => x.ResourceId == Convert.ToInt32(externalReference.ExternalReference))
                                          .Where(x => !existingFiles.Contains(x.Path))
                                          .Where(x => !_config.ExcludeExternalFilePatterns.Any(pattern => x.Path.Contains(pattern)))
                                          .ToList())
                {
                    hasChanged = UploadExternalFileToInternalSystem(externalReference, file) || hasChanged;
                }

                return hasChanged;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
            }

            return false;
        }

        private bool UploadExternalFileToInternalSystem(IExternalReferenceModelResult externalReference, FileInfoResponse file)
        {
            try
            {
                var data = _externalValbeTraRepository.DownloadFile(Convert.ToInt32(externalReference.ExternalReference), file.Path);
                _internalValbeTraRepository.UploadFile(externalReference.WorkorderId, file.Path, data);

                return true;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
                return false;
            }
        }
    }
}
