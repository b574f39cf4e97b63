/*
 * Builds the currency import job. AppliesTo accepts configs of type ImportVismaNetCurrencies.
 * Create wraps the config, creates a VismaNetApiClient from it, and returns an ImportCurrencies
 * using the injected currency service.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies
{
    public class ImportCurrenciesFactory : IExternalSyncFactory
    {
        private readonly IImportedCurrencyService _service;

        public ImportCurrenciesFactory(IImportedCurrencyService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetCurrencies;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The config is built first because the client needs it for authentication and the job
            // needs it for company and resync settings.
            var config = new ImportCurrenciesConfig(syncConfig);

            var client = new VismaNetApiClient(config);

            return new ImportCurrencies(config, client, _service);
        }
    }
}
