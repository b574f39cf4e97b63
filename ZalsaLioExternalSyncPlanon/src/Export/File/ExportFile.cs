/*
 * Copies files from Melroro orders to their linked Planon orders. Run asks the workorder service
 * for orders tied to this system since FetchFrom and handles them one by one, blocking on each
 * async export. For each order it flattens the Melroro folder structure into files and reads the
 * Planon order. It then uploads, as a base64 data URI, every file whose name is not already among
 * the Planon attachments. Each remote call catches and logs its own exceptions and returns an
 * empty or negative result, so one failing order or file does not stop the rest.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using ZalsaLio.ExternalSync.Planon.ApiClient.Import;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.Planon.Export.File
{
    public class ExportFile : BaseExternalSync
    {
        private readonly ExportConfig _config;
        private readonly IPlanonApiClient _planon;
        private readonly IValbeTraClient _melroro;
        private readonly IWorkorderService _workorderService;
        private readonly ILogger<ExportFile> _logger;

        public ExportFile(
            ExportConfig config, 
            IPlanonApiClient planon, 
            IValbeTraClient melroro, 
            IWorkorderService workorderService, 
            ILogger<ExportFile> logger)
        {
            _config = config;
            _planon = planon;
            _melroro = melroro;
            _workorderService = workorderService;
            _logger = logger;
        }

        /// <summary>
        /// Takes the orders linked to Planon under this system's name that changed since
        /// FetchFrom and exports each one's files.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            var workorders = _workorderService.GetExternalWorkordersByStatuses(new GetExternalWorkordersByStatusesModel
            {
                CompanyId = _config.CompanyId,
                ExternalSystem = _config.SystemName,
                FetchFrom = _config.FetchFrom
            }).ToList();

            var changes = false;
            foreach (var workorder in workorders)
            {
                // The compound |= still runs ExportWorkorderFiles for every order; changes ends
                // true if any single upload reported success.
                changes |= ExportWorkorderFiles(workorder).GetAwaiter().GetResult();
            }

            return Completed(changes);
        }

        private async Task<bool> ExportWorkorderFiles(IExternalWorkorderUpdatesModelResult workorder)
        {
            var workorderFiles = await GetMelroroWorkorderFiles(workorder);
            // No Melroro files, or a failed folder read, ends the order before Planon is
            // contacted.
            if (workorderFiles.None()) return false;

            var planonWorkorder = await GetPlanonWorkorder(workorder);
            if (planonWorkorder == null) return false;

            var changes = false;
            foreach (var file in workorderFiles)
            {
                // Files are matched to Planon attachments by exact filename only, so a file
                // already present under the same name is never sent again even if its content
                // changed.
                if (planonWorkorder.attachments.Any(x => x.filename == file.Filename)) continue;
                
                var bytes = await GetMelroroFileBytes(workorder, file);
                // A null result means the download failed and was logged; the file is skipped and
                // the loop goes on.
                if (bytes != null)
                {
                    changes |= await ExportPlanonFile(workorder, file, bytes);
                }
            }
            
            return changes;
        }

        private async Task<bool> ExportPlanonFile(
            IExternalWorkorderUpdatesModelResult workorder, 
            FileInfoResponse file,
            byte[] bytes)
        {
            try
            {
                var base64 = Convert.ToBase64String(bytes);
            
                // The upload body carries the filename twice and the whole file as an
                // application/octet-stream base64 data URI.
                var export = new ExportFileRequest
                {
                    filename = file.Filename,
                    description = file.Filename,
                    data = "data:application/octet-stream;base64," + base64,
                };
            
                // Uploads go to the same order URL that GetPlanonWorkorder reads,
                // PlanonSuppliers/orders/{number}.
                var endpoint = PlanonWorkorderEndpoint(workorder.ExternalReference);
                // The client's boolean result is what Run counts as a change.
                return await _planon.UploadFile(endpoint, export);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Could not export file to Planon (workorder id: {workorder.WorkorderId} - order number: {workorder.ExternalReference} - file: {file.Filename})");
                return false;
            }
        }

        private async Task<byte[]> GetMelroroFileBytes(IExternalWorkorderUpdatesModelResult workorder, FileInfoResponse file)
        {
            try
            {
                return await _melroro.Workorder.GetFile(workorder.WorkorderId, file.Path);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Could not retrieve file bytes from Melroro (workorder id: {workorder.WorkorderId} - order number: {workorder.ExternalReference} - file: {file.Filename})");
                
                return null;
            }
        }

        /// <summary>
        /// Builds Url/PlanonSuppliers/orders/{workorderNumber}, using the order's ExternalReference
        /// as the Planon number.
        /// </summary>
        private Endpoint PlanonWorkorderEndpoint(string workorderNumber)
        {
            return new Endpoint(_config.Url, "PlanonSuppliers/orders")
            {
                WorkorderNumber = workorderNumber
            };
        }

        private async Task<List<FileInfoResponse>> GetMelroroWorkorderFiles(IExternalWorkorderUpdatesModelResult workorder)
        {
            try
            {
                var httpResponse = await _melroro.Workorder.GetFolderStructure(workorder.WorkorderId);
                // An unsuccessful response yields an empty list rather than an error, so the order
                // is treated as having no files.
                if (!httpResponse.TryGetValue(out var response))
                {
                    return new List<FileInfoResponse>();
                }

                // The result of FlattenFiles is materialized into a list; each file's Path is what
                // GetMelroroFileBytes later passes to GetFile.
                return response.FlattenFiles().ToList();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Could not retrieve workorder folder structure (workorder id: {workorder.WorkorderId} - order number: {workorder.ExternalReference})");
                
                return new List<FileInfoResponse>();
            }
        }

        private async Task<ApiClient.Import.Workorder> GetPlanonWorkorder(IExternalWorkorderUpdatesModelResult workorder)
        {
            try
            {
                var endpoint = PlanonWorkorderEndpoint(workorder.ExternalReference);
                // A thrown error becomes null, which makes ExportWorkorderFiles skip every file of
                // the order.
                return await _planon.Get<ApiClient.Import.Workorder>(endpoint);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, $"Could not retrieve Panon workorder (workorder id: {workorder.WorkorderId} - order number: {workorder.ExternalReference})");
                
                return null;
            }
        }
    }
}
