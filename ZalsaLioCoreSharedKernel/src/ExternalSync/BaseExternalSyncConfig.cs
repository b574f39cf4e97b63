using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public abstract class BaseExternalSyncConfig : IExternalSyncConfig
    {
        private readonly ExternalSyncConfig _externalSyncConfig;

        protected BaseExternalSyncConfig(ExternalSyncConfig externalSyncConfig)
        {
            _externalSyncConfig = externalSyncConfig;
        }

        /// <summary>
        /// A missing company gives 0.
        /// </summary>
        public int CompanyId => _externalSyncConfig.Company.GetValueOrDefault();

        public virtual bool Resync => _externalSyncConfig.Resync;

        /// <summary>
        /// The last sync time; a resync or a config never synced starts from its creation time.
        /// </summary>
        public virtual DateTime FetchFrom => Resync || !_externalSyncConfig.Sync.HasValue || _externalSyncConfig.Sync.Value == DateTime.MinValue
            ? _externalSyncConfig.Created.GetValueOrDefault(DateTime.MinValue)
            : _externalSyncConfig.Sync.Value;
    }
}
