/*
 * Builds the price list import for configurations whose ResourceType is ImportPriceLists. Unlike
 * the other factories here, it builds no API client. Create only wraps the configuration and pairs
 * it with the injected service, because the integration reads its price lists from
 * PriceListRepository.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Import.PriceLists
{
    public class ImportPriceListsFactory : IExternalSyncFactory
    {
        private readonly IImportedPriceListService _service;

        public ImportPriceListsFactory(IImportedPriceListService service)
        {
            _service = service;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int) ExternalSyncResourceType.ImportPriceLists;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportPriceListsConfig(syncConfig);

            return new ImportPriceListsIntegration(config, _service);
        }
    }
}
