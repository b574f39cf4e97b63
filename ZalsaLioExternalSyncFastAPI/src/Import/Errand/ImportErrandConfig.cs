/*
 * Maps the generic sync parameters to named settings for the errand import. Each property reads
 * the stored config on every access, and FetchFrom and CompanyId come from the base class.
 */
using System;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Errand
{
    public class ImportErrandConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportErrandConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        /// new Uri throws on null or malformed text, and Parameter4 below behaves the same way.
        /// </summary>
        public Uri FastApiBaseUri => new Uri(_syncConfig.Parameter1);
        public string FastApiUsername => _syncConfig.Parameter2;
        public string FastApiPassword => _syncConfig.Parameter3;
        
        public Uri ValbeTraBaseUrl => new Uri(_syncConfig.Parameter4);
        public string ValbeTraKey => _syncConfig.Parameter5;
        
        public string DefaultProject => _syncConfig.Parameter6;
        
        /// <summary>
        /// Falls back to "fastapi_errand" when Parameter9 is null or empty.
        /// </summary>
        public string SystemName => !string.IsNullOrEmpty(_syncConfig.Parameter9) ? _syncConfig.Parameter9 : "fastapi_errand";
    }
}
