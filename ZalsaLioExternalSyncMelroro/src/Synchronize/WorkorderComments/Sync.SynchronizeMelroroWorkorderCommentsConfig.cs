/*
 * Exposes comment sync settings by reading numbered slots of the stored sync config on every
 * access. Slots 1 to 3 hold the API address, user name and password, slot 4 the system name, slots
 * 5 and 6 the internal and external salesman ids, and slot 7 the query text.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class SynchronizeMelroroWorkorderCommentsConfig : BaseExternalSyncConfig, ISynchronizeMelroroWorkorderCommentsConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string Api => _syncConfig.Parameter1;
        public string Username => _syncConfig.Parameter2;
        public string Password => _syncConfig.Parameter3;        
        /// <summary>
        /// A null or empty slot 4 falls back to Configuration.DefaultExternalSystem.
        /// </summary>
        public string ExternalSystemName => !string.IsNullOrEmpty(_syncConfig.Parameter4) ? _syncConfig.Parameter4 : Configuration.DefaultExternalSystem;
        /// <summary>
        /// Parsed again on every read.
        /// </summary>
        public IEnumerable<DynamicQuery> Queries => DynamicQuery.CreateQueriesFromString(_syncConfig.Parameter7);
        public int? InternalSalesmanId => _syncConfig.Parameter5.ToNullableInt();
        public int? ExternalSalesmanId => _syncConfig.Parameter6.ToNullableInt();

        public SynchronizeMelroroWorkorderCommentsConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }        
    }
}
