/*
 * Exposes the ExternalSyncConfig fields under the names this payment import uses. Resync is public
 * because the import uses it to delete stored payments before a full fetch.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePaymentConfig
    {
        private readonly ExternalSyncConfig _config;

        /// <summary>
        /// Throws on each read when Company is null, which stops Create in the factory.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        public string BaseUrl => _config.Parameter1;
        public string ClientId => _config.Parameter2;
        public string ClientSecret => _config.Parameter3;
        public string IdentityBaseUrl => _config.Parameter4;
        public bool Resync => _config.Status == (int)SynkType.Resynk;
        /// <summary>
        /// Null on a resync, so the repository call gets no start date; otherwise the last Sync
        /// time.
        /// </summary>
        public DateTime? FetchFrom => Resync ? null : _config.Sync;

        public ImportSupplierInvoicePaymentConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
