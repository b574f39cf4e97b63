/*
 * Reads the KlarPris base URL, API key and token from the generic sync config's first three
 * parameters, in that order. The values are read on each access and are not checked here; Endpoint
 * checks them.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.KlarPris.Imports.CustomerWholesalers
{
    public class ImportWholesalersConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportWholesalersConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            this._syncConfig = syncConfig;
        }

        public string KlarPrisBaseUrl => _syncConfig.Parameter1;
        public string KlarPrisKey => _syncConfig.Parameter2;
        public string KlarPrisToken => _syncConfig.Parameter3;
    }
}
