/*
 * Gives the accounts import its company, resync flag and fetch start, read from the sync config on
 * top of the authentication settings.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Accounts
{
    public class ImportAccountsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public ImportAccountsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Falls back to int.MinValue when no company is set.
        /// </summary>
        public int CompanyId => _config.Company.GetValueOrDefault(int.MinValue);
        public bool Resync => _config.Status == (int)ExternalSyncStatus.ManualSync;
        public System.DateTime? FetchFrom => !Resync ? _config.Sync : null;
    }
}
