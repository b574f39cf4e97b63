using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Sends the company's pending external_sync rows through the first export that applies to
    /// each; rows no export applies to stay pending.
    /// </summary>
    public class ExportHandler : BaseExternalSync
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly ILogger _logger;
        private readonly IExport[] _exports;
        private readonly ExternalSyncConfig _config;

        public ExportHandler(IExternalSyncService externalSyncService, ILogger<ExportHandler> logger, IExport[] exports, ExternalSyncConfig config)
        {
            _externalSyncService = externalSyncService;
            _logger = logger;
            _exports = exports;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var objectTypes = Enum.GetValues(typeof(ExternalSyncObjectType)).Cast<ExternalSyncObjectType>().ToArray();
            var changes = false;
            foreach (var externalSync in _externalSyncService.GetExternalSyncsToExecute(new ExternalSyncModel(_config.Company.GetValueOrDefault(), objectTypes)))
            {
                var export = _exports.FirstOrDefault(x => x.AppliesTo(externalSync));
                if (export != null)
                    changes |= Export(_externalSyncService, _logger, externalSync, () => export.Execute(_config, externalSync));
            }
            return Completed(changes);
        }

        /// <summary>
        /// Counts the attempt, runs the export and marks the row completed with its result; a
        /// failure is logged and stored on the row, which is retried later.
        /// </summary>
        internal static bool Export(IExternalSyncService externalSyncService, ILogger logger, IExternalSyncModelResult externalSync, Func<IExternalSyncExportResult> export)
        {
            externalSyncService.UpdateExecuted(new ExternalSyncRowModel(externalSync.Id));
            try
            {
                externalSyncService.UpdateCompleted(new ExternalSyncRowModel(externalSync.Id, export()));
                return true;
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Export of external sync {Id} failed: {Message}", externalSync.Id, ex.Message);
                externalSyncService.Error(new ExternalSyncRowModel(externalSync.Id, error: ex.ConcatenateMessages()));
                return false;
            }
        }
    }
}
