/*
 * Builds the Visma.net import for default prices: AppliesTo accepts a stored sync config by its
 * resource type, and Create turns that config into a typed config, an API client and the import
 * object that uses them with the two price services.
 */
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    /// <summary>
    /// Chosen only for DefaultPrices configs. Each run gets its own config and API client. Only the
    /// two injected services are shared.
    /// </summary>
    public class ImportDefaultPricesFactory : IExternalSyncFactory
    {
        private readonly IImportedPriceListService _priceListService;
        private readonly IImportedPriceService _priceService;

        public ImportDefaultPricesFactory(IImportedPriceListService priceListService, IImportedPriceService priceService)
        {
            _priceListService = priceListService;
            _priceService = priceService;
        }

        public bool AppliesTo(Core.Types.__ExternalSync.ExternalSyncConfig externalSyncConfig)
        {
            // The enum is cast to int because the stored config keeps the resource type as a
            // number; any other value returns false.
            return externalSyncConfig.ResourceType == (int) ResourceType.DefaultPrices;
        }

        public IExternalSync Create(Core.Types.__ExternalSync.ExternalSyncConfig syncConfig)
        {
            // The config is built first because the client's constructor takes it, and the same
            // instance goes to the import, so both read the same settings.
            var config = new ImportDefaultPricesConfig(syncConfig);
            var client = new VismaNetApiClient(config);
            return new ImportDefaultPrices(config, client, _priceListService, _priceService);
        }
    }
}
