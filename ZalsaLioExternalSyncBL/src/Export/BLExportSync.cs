/*
 * A single sync run that hands its stored config to the export handler.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public class BLExportSync : BaseExternalSync
    {
        private readonly IBLExportHandler _blExportHandler;
        private readonly ExternalSyncConfig _config;

        public BLExportSync(IBLExportHandler blExportHandler, ExternalSyncConfig config)
        {
            _blExportHandler = blExportHandler;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            _blExportHandler.Execute(_config);
            // Reports completed with changes whenever the handler returns without throwing,
            // whatever it actually exported.
            return CompletedWithChanges();
        }
    }
}
