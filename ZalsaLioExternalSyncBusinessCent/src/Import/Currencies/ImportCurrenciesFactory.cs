/*
 * Chosen when a sync config's ResourceType equals the Business Central currencies import type. It
 * builds a currency import whose API client is created from the same config that supplies the
 * company, URL and dates. The single injected currency service is shared by every import this
 * factory creates.
 */
using ZalsaLio.Core.Services.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Currencies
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
            return externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportBusinessCentralCurrencies;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCurrenciesConfig(syncConfig);
            var apiClient = new BusinessCentralApiClient(config);

            return new ImportCurrencies(config, apiClient, _service);
        }
    }
}
