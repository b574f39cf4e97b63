/*
 * Builds the price import for configurations whose ResourceType is ImportPrices. Create wraps the
 * configuration and builds a new API client from it. It gives both to the integration along with
 * the injected price service, which every integration created here shares.
 */
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.Prices
{
    public class ImportPricesFactory : IExternalSyncFactory
    {
        private readonly IImportedPriceService _service;

        public ImportPricesFactory(IImportedPriceService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int) ExternalSyncResourceType.ImportPrices;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportPricesConfig(syncConfig);
            var client = new BjornLundenApiClient(config);

            return new ImportPricesIntegration(config, client, _service);
        }
    }
}
