/*
 * Exposes the sync config's first parameter as the import folder and its second as the default
 * project for imported workorders.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    public class ImportWorkorderConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportWorkorderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
        public string Folder => _syncConfig.Parameter1;

        public string DefaultProject => _syncConfig.Parameter2;
    }
}
