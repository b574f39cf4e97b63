/*
 * Builds currency-import jobs. For a matching configuration it creates a token manager for the
 * company's identity endpoint, then a Visma eEkonomi repository that uses that manager and the
 * client credentials. It returns a new ImportCurrencies over them. The currency service and token
 * repository are shared by every job.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Currencies
{
    public class ImportCurrenciesFactory : IExternalSyncFactory
    {
        private readonly IImportedCurrencyService _importedCurrencyService;

        private readonly ITokenRepository _tokenRepository;

        public ImportCurrenciesFactory(IImportedCurrencyService importedCurrencyService, ITokenRepository tokenRepository)
        {
            _importedCurrencyService = importedCurrencyService;
            _tokenRepository = tokenRepository;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCurrenciesConfig(syncConfig);

            // Reading CompanyId here makes a configuration without a company fail at creation,
            // before any request is sent.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);

            var vismaEEkonomiRepository =
                new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);

            return new ImportCurrencies(vismaEEkonomiRepository, _importedCurrencyService, config);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Selects this factory only for the V2 currency import resource type.
            return (int)ExternalSyncType.ImportVismaeEkonomiV2Currencies == externalSyncConfig.ResourceType;
        }
    }
}
