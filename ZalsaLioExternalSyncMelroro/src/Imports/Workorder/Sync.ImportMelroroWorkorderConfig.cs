/*
 * Exposes the workorder import settings by reading numbered parameter slots of the stored sync
 * config each time a property is read.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;
using static ZalsaLio.Core.Types.Extensions.String.ToBoolean.StringToBoolean;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public class ImportMelroroWorkorderConfig : BaseExternalSyncConfig, IImportMelroroWorkorderConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string Api => _syncConfig.Parameter1;
        public string Username => _syncConfig.Parameter2;
        public string Password => _syncConfig.Parameter3;        
        /// <summary>
        /// A null or empty slot 4 falls back to Configuration.DefaultExternalSystem.
        /// </summary>
        public string ExternalMelroroSystemName => !string.IsNullOrEmpty(_syncConfig.Parameter4) ? _syncConfig.Parameter4 : Configuration.DefaultExternalSystem;
        public string DefaultProject => _syncConfig.Parameter5;
        public bool AllowUpdate => _syncConfig.Parameter6.ToBoolean();
        /// <summary>
        /// A missing creation time becomes DateTime.MinValue.
        /// </summary>
        public DateTime SyncCreated => _syncConfig.Created.GetValueOrDefault(DateTime.MinValue);
        /// <summary>
        /// Parsed afresh from slot 7 on every read and every enumeration; an empty slot yields no
        /// queries.
        /// </summary>
        public IEnumerable<DynamicQuery> Queries => DynamicQuery.CreateQueriesFromString(_syncConfig.Parameter7);        

        public ImportMelroroWorkorderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;            
        }
    }
}
