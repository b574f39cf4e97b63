/*
 * Exposes the customer-invoice import settings over the stored sync config, mapping numbered
 * parameters to named values and throwing NullReferenceException with the field name when a
 * required one is null.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CustomerInvoices
{
    public class ImportCustomerInvoicesConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportCustomerInvoicesConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Each accessor reads the underlying config on every call, so a missing Company or
        /// parameter throws only when it is first used, not at construction.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

        public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
        public string Dimension => _config.Parameter5 ?? throw new NullReferenceException("Parameter5 is null");

        /// <summary>
        /// DownloadUrl is the base for PDF downloads, kept separate from Url, which serves the
        /// listings.
        /// </summary>
        public string DownloadUrl => _config.Parameter9 ?? throw new NullReferenceException("Parameter9 is null");
    }
}
