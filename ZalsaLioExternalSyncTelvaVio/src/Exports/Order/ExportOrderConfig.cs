/*
 * Reads the order-export settings from a generic sync config: Parameter1 serves as the API URL,
 * Parameter2 as the token, and a missing company number becomes 0.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
    public class ExportOrderConfig : BaseExternalSyncConfig, IExportOrderConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ExportOrderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Url => _syncConfig.Parameter1;
        public string Token => _syncConfig.Parameter2;

        public int Company => _syncConfig.Company ?? 0;
    }
}
