/*
 * Wires up price-list imports. The factory claims sync configs whose resource type is PriceLists,
 * then builds a config, a Visma.net client and an ImportPriceLists job that uses the injected
 * price-list service. ImportPriceListsModel maps one Visma.net price class to a price list entry,
 * using the class id as its number and its description as its name.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.PriceLists
{
    public class ImportPriceListsFactory : IExternalSyncFactory
    {
        private readonly IImportedPriceListService _service;

        public ImportPriceListsFactory(IImportedPriceListService service)
        {
            _service = service;
        }

        public bool AppliesTo(Core.Types.__ExternalSync.ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int) ResourceType.PriceLists;
        }

        /// <summary>
        /// Each call builds a new config and client from the given sync config.
        /// </summary>
        public IExternalSync Create(Core.Types.__ExternalSync.ExternalSyncConfig syncConfig)
        {
            var config = new ImportPriceListsConfig(syncConfig);
            var client = new VismaNetApiClient(config);
            return new ImportPriceLists(config, client, _service);
        }
    }

    internal class ImportPriceListsModel : IImportedPriceListModel
    {
        private readonly ImportPriceListsConfig _config;
        private readonly PriceClass _priceClass;

        public ImportPriceListsModel(ImportPriceListsConfig config, PriceClass priceClass)
        {
            _config = config;
            _priceClass = priceClass;
        }

        public int? Company => _config.CompanyId;
        public string No => _priceClass.Id;
        public string Name => _priceClass.Description;
        public string Note => null;
        /// <summary>
        /// The default price list sets NoDelete to 1, but these lists leave it null.
        /// </summary>
        public int? NoDelete => null;
    }
}
