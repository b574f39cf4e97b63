/*
 * Maps the generic sync config to import settings. Parameter1 is the receipt folder and Parameter2
 * the default project.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts
{
    public class ImportLoadingReceiptsConfig : IImportLoadingReceiptsConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportLoadingReceiptsConfig(ExternalSyncConfig syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Path => _syncConfig.Parameter1;
        public string DefaultProject => _syncConfig.Parameter2;
        /// <summary>
        /// A missing company becomes 0.
        /// </summary>
        public int Company => _syncConfig.Company.GetValueOrDefault();
    }
}
