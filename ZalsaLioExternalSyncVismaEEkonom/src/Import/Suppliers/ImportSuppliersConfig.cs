/*
 * Reads the supplier-import settings from a generic ExternalSyncConfig. It names the positional
 * parameters and derives the resync flag and the fetch start time.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Suppliers
{
    public class ImportSuppliersConfig
    {
        private readonly ExternalSyncConfig _config;

        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

        public string BaseUrl => _config.Parameter1;

        public string  ClientId => _config.Parameter2;

        public string ClientSecret => _config.Parameter3;

        public string IdentityBaseUrl => _config.Parameter4;

        /// <summary>
        /// A sync whose status equals SyncStatus.Genomfört is treated as a resync.
        /// </summary>
        public bool Resync => _config.Status == (int)SyncStatus.Genomfört;

        /// <summary>
        /// A resync gives null, so the stored Sync time is ignored. Otherwise that time is used as
        /// the start for fetching.
        /// </summary>
        public DateTime? FetchFrom => Resync ? null : _config.Sync;

        public ImportSuppliersConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
