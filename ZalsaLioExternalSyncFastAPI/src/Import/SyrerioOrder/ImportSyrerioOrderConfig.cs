/*
 * Maps the generic sync parameters to named settings for the Syrerio order import, reading the
 * stored config on each access; FetchFrom and CompanyId come from the base class. Here Parameter12
 * is the DB access base URL, while the plain order import reads it as the contractor filter.
 */
using System;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FastAPI.Import.SyrerioOrder
{
    public class ImportSyrerioOrderConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportSyrerioOrderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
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
        /// Uses the same "fastapi_order" fallback as the plain order import when Parameter9 is null
        /// or empty.
        /// </summary>
        public string SystemName => !string.IsNullOrEmpty(_syncConfig.Parameter9) ? _syncConfig.Parameter9 : "fastapi_order";
        
        /// <summary>
        /// True only for the exact string "1"; Parameter11 below follows the same rule.
        /// </summary>
        public bool UpdateIfExists => _syncConfig.Parameter10 == "1";
        
        public bool WriteBackWorkorderId => _syncConfig.Parameter11 == "1";
        
        /// <summary>
        /// The DB access settings are raw strings, with no parsing or default.
        /// </summary>
        public string SyrerioDbAccessBaseUrl => _syncConfig.Parameter12;
        
        public string SyrerioDbAccessUsername => _syncConfig.Parameter13;
        
        public string SyrerioDbAccessPassword => _syncConfig.Parameter14;
        
        public string SyrerioDbAccessSystemName => _syncConfig.Parameter15;
        
        /// <summary>
        /// A null or empty value disables the contractor filter.
        /// </summary>
        public string OrderContractorActorFullNameFilter => _syncConfig.Parameter16;
    }
}
