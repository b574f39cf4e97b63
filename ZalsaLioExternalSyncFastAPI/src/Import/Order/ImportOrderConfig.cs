/*
 * Maps the generic sync parameters to named order import settings, read afresh on each access;
 * FetchFrom and CompanyId come from the base class.
 */
using System;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Order
{
    public class ImportOrderConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportOrderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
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
        /// Falls back to "fastapi_order" when Parameter9 is null or empty.
        /// </summary>
        public string SystemName => !string.IsNullOrEmpty(_syncConfig.Parameter9) ? _syncConfig.Parameter9 : "fastapi_order";
        
        /// <summary>
        /// Only the exact string "1" enables this, while "true", " 1" or null give false;
        /// Parameter11 below follows the same rule.
        /// </summary>
        public bool UpdateIfExists => _syncConfig.Parameter10 == "1";
        
        public bool WriteBackWorkorderId => _syncConfig.Parameter11 == "1";

        /// <summary>
        /// A null or empty value turns the contractor filter off.
        /// </summary>
        public string OrderContractorActorFullNameFilter => _syncConfig.Parameter12;
    }
}
