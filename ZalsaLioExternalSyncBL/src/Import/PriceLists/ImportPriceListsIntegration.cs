/*
 * Imports the price lists held by PriceListRepository for the configured company. A manual resync
 * first deletes the company's earlier imported price lists, and then one model per price list goes
 * to the service. Run reports changes even when the repository returns none.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Import.PriceLists
{
    public class ImportPriceListsIntegration : BaseExternalSync
    {
        private readonly ImportPriceListsConfig _config;
        private readonly IImportedPriceListService _importService;

        public ImportPriceListsIntegration(ImportPriceListsConfig config, IImportedPriceListService importService)
        {
            _config = config;
            _importService = importService;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            var priceLists = PriceListRepository.GetPriceLists();

            foreach (var priceList in priceLists)
            {
                _importService.Import(new ImportPriceListModel(priceList, _config));
            }

            return CompletedWithChanges();
        }
    }
}
