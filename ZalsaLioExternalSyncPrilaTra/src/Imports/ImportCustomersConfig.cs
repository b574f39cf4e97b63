/*
 * Adds the company, resync flag and URL the customer import needs to the authentication settings
 * read from the same ExternalSyncConfig.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.PrilaTra.Api.Authentication;

namespace ZalsaLio.ExternalSync.PrilaTra.Imports
{
    public class ImportCustomersConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;
        
        public ImportCustomersConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

        /// <summary>
        /// Throws NullReferenceException on read when the config has no company.
        /// </summary>
        public int CompanyId => _config.Company ?? throw new System.NullReferenceException("Company is null");
        public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
        /// <summary>
        /// Hides the base Url with the same getter; code typed as the base class still gets the
        /// base version.
        /// </summary>
        public string Url => _config.Parameter1 ?? throw new System.NullReferenceException("Parameter1 is null");
    }
}
