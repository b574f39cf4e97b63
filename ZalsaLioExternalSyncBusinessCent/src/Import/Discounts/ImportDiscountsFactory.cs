/*
 * Lets the sync host pick and build discount imports. AppliesTo matches configs whose resource
 * type is the discount import type. Create wraps the raw config, builds an API client from that
 * wrapper and returns an ImportDiscounts that shares this factory's discount service.
 */
using ZalsaLio.Core.Services.ImportedDiscount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Discounts;

public class ImportDiscountsFactory : IExternalSyncFactory
{
    private readonly IImportedDiscountService _service;

    public ImportDiscountsFactory(IImportedDiscountService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        var resourceType = externalSyncConfig.ResourceType;

        // A null resource type never matches.
        return resourceType.HasValue && resourceType.GetValueOrDefault() == (int)ExternalSyncType.ImportBusinessCentralDiscounts;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportDiscountsConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportDiscounts(config, client, _service);
    }
}
