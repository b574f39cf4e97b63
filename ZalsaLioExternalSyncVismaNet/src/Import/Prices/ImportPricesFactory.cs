/*
 * Creates the price import job for sync configs whose resource type equals ImportVismaNetPrices.
 * Each Create call builds a fresh config wrapper and an API client from it. It passes on both the
 * price service and the price list service held by the factory, because the job creates missing
 * lists before it imports prices.
 */
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Prices;

public class ImportPricesFactory : IExternalSyncFactory
{
    private readonly IImportedPriceService _service;
    private readonly IImportedPriceListService _priceListService;

    public ImportPricesFactory(IImportedPriceService service, IImportedPriceListService priceListService)
    {
        _service = service;
        _priceListService = priceListService;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetPrices;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPricesConfig(syncConfig);
        var client = new VismaNetApiClient(config);
        return new ImportPrices(config, client, _service, _priceListService);
    }
}
