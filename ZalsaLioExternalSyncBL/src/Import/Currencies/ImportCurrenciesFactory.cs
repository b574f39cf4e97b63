/*
 * Picks the currencies-import sync for a config and builds it: the config is wrapped once, and
 * that same instance authenticates the API client and drives the integration.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Currencies
{
    public class ImportCurrenciesFactory : IExternalSyncFactory
    {
        private readonly IImportedCurrencyService _service;

        /// <summary>
        /// The injected service is shared by every integration this factory creates.
        /// </summary>
        public ImportCurrenciesFactory(IImportedCurrencyService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Matched only by resource type; no other field of the config is checked.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBjornLundenCurrencies;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCurrenciesConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportCurrenciesIntegration(config, client, _service);
        }
    }
}
