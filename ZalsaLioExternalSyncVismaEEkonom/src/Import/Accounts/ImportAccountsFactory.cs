/*
 * Builds an ImportAccounts sync for configs whose ResourceType is Account. Each Create call wraps
 * the config and makes a TokenManager from the identity URL, the company and the shared token
 * repository. It then builds a repository client from the API base URL, that token manager and the
 * client credentials. Each sync therefore gets its own client, while the import service and token
 * store are shared.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Accounts
{
    public class ImportAccountsFactory : IExternalSyncFactory
    {
        private readonly IImportedAccountService _service;
        private readonly ITokenRepository _repository;

        public ImportAccountsFactory(
            IImportedAccountService service,
            ITokenRepository repository
            )
        {
            _service = service;
            _repository = repository;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)Core.Types.Enums.ExternalSyncObjectType.Account;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportAccountsConfig(syncConfig);

            // CompanyId is read here, so a config without Company throws NullReferenceException
            // when the sync is created, before it runs.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _repository);

            return new ImportAccounts(
                new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret),
                _service,
                config
            );
        }
    }
}
