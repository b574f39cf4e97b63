/*
 * Gives one article-import sync configuration readable names: generic parameters become endpoints
 * and client credentials, and the status selects a resync.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Articles
{
    public class ImportArticlesConfig
    {
        private readonly ExternalSyncConfig _config;

        public ImportArticlesConfig(ExternalSyncConfig config)
        {
            _config = config;
        }

        /// <summary>
        /// Throws on every read while the company is unset.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
        public string BaseUrl => _config.Parameter1;
        public string ClientId => _config.Parameter2;
        public string ClientSecret => _config.Parameter3;
        public string IdentityBaseUrl => _config.Parameter4;

        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        /// <summary>
        /// Null during a resync; otherwise the last sync time.
        /// </summary>
        public DateTime? FetchFrom => Resync ? null : _config.Sync;
    }
}
