/*
 * Maps the generic sync configuration's numbered parameters to the named settings the inspection
 * import uses.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public class ImportOrderSyncConfig : BaseExternalSyncConfig, IImportOrderSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportOrderSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Url => _syncConfig.Parameter1;
        public string Token => _syncConfig.Parameter2;
        /// <summary>
        /// A missing default project becomes an empty string, and a missing company becomes 0.
        /// </summary>
        public string DefaultProject => _syncConfig.Parameter3 ?? "";
        public int Company => _syncConfig.Company.GetValueOrDefault();
        public string NoDefaultProjectText => _syncConfig.Parameter4;
    }
}
