/*
 * Lets the sync host pick and build price list imports. AppliesTo matches configs whose resource
 * type is the price list import type. Create wraps the raw config, builds an API client from that
 * wrapper and returns an ImportPriceLists that shares this factory's price list service.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.PriceLists;

public class ImportPriceListsFactory : IExternalSyncFactory
{
    private readonly IImportedPriceListService _service;

    public ImportPriceListsFactory(IImportedPriceListService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        var resourceType = externalSyncConfig.ResourceType;

        // A null resource type never matches.
        return resourceType.HasValue && resourceType.GetValueOrDefault() == (int)ExternalSyncType.ImportBusinessCentralPriceLists;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPriceListsConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportPriceLists(config, client, _service);
    }
}
