/*
 * Selects and builds the salary data sync for the external sync runner. AppliesTo matches configs
 * whose ResourceType equals the salary data sync enum value. Create validates the config, then
 * builds a new token manager and API client for each sync it creates, while the repository
 * instance is shared across all of them.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.Sync.Repository;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Sync
{
    public class SalaryDataSyncFactory : IExternalSyncFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly ISalaryDataRepository _salesmanRepository;

        public SalaryDataSyncFactory(ITokenRepository tokenRepository, ISalaryDataRepository salesmanRepository)
        {
            _tokenRepository = tokenRepository;
            _salesmanRepository = salesmanRepository;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.VismaOnlineSalaryDataSync;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Validation runs first, so a config missing the company, client id or secret throws
            // before any client is built.
            var config = SalaryDataSyncConfig.Create(syncConfig);
            // The token manager gets the auth URL and company id. It is then handed to the API
            // client together with the client id and secret.
            var tokenManager = new TokenManager(config.AuthBaseUrl, config.CompanyId, _tokenRepository, "");
            var api = new VismaVlsApiClient(config.ApiBaseUrl, tokenManager, config.ClientId, config.ClientSecret);

            return new SalaryDataSync(_salesmanRepository, api, config);
        }
    }
}
