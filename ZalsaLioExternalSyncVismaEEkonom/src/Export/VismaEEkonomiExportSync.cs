/*
 * Adapts the export handler to the BaseExternalSync run contract, keeping the config it was
 * created with and passing it to the handler on each Run.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export
{
    public class VismaEEkonomiExportSync : BaseExternalSync
    {
        private readonly IVismaEEkonomiExportHandler _vismaEEkonomiExportHandler;
        private readonly ExternalSyncConfig _config;

        public VismaEEkonomiExportSync(
            IVismaEEkonomiExportHandler vismaEEkonomiExportHandler,
            ExternalSyncConfig config
        )
        {
            _vismaEEkonomiExportHandler = vismaEEkonomiExportHandler;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            _vismaEEkonomiExportHandler.Execute(_config);

            // Reports completion with changes every time, even when the handler exported nothing;
            // an exception from the handler propagates instead.
            return CompletedWithChanges();
        }
    }
}
