/*
 * Exposes the generic ExternalSyncConfig fields under the names this article import uses:
 * Parameter1 to Parameter4 hold the API base URL, client id, client secret and identity base URL.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.MelroroArticles
{
    public class ImportMelroroArticlesConfig
    {
        private readonly ExternalSyncConfig _config;
        private bool Resync => _config.Status == (int) SynkType.Resynk;
        /// <summary>
        /// Throws on each read when Company is null, so the factory fails before any API object is
        /// built.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        public string BaseUrl => _config.Parameter1;
        public string ClientId => _config.Parameter2;
        public string ClientSecret => _config.Parameter3;
        public string IdentityBaseUrl => _config.Parameter4;
        
        /// <summary>
        /// A resync status gives null in place of the last Sync time.
        /// </summary>
        public DateTime? FetchFrom => Resync ? null : _config.Sync;

        public ImportMelroroArticlesConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
