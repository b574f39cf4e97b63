/*
 * Wraps the sync configuration for price imports. A missing company becomes int.MinValue and a
 * ManualSync status marks a resync. FetchFrom is null on a resync and the config's Sync time
 * otherwise.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Prices
{
    public class ImportPricesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportPricesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        public int CompanyId => _config.Company ?? int.MinValue;

        public bool Resync => _config.Status == (int)ExternalSyncStatus.ManualSync;

        public DateTime? FetchFrom => Resync ? null : _config.Sync;
    }
}
