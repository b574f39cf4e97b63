/*
 * Exposes company, resync status, fetch start and API base URL for purchase-invoice import from
 * the stored sync config. The accessors read it lazily and throw when Company or Parameter1 is
 * null.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoices
{
    public class ImportSupplierInvoicesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportSupplierInvoicesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        /// <summary>
        /// FetchFrom is recomputed by DateTimeHandler from the config on each read.
        /// </summary>
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

        public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    }
}
