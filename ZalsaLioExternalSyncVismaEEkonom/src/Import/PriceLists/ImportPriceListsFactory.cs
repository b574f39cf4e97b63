/*
 * Connects the fixed price list import to the sync framework. AppliesTo selects configs whose
 * resource type is the V2 price list type, and Create wraps the config and returns a runner that
 * uses the injected price list service.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceLists;

public class ImportPriceListsFactory : IExternalSyncFactory
{
    private readonly IImportedPriceListService _service;

    public ImportPriceListsFactory(IImportedPriceListService service)
    {
        _service = service;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportPriceListsConfig(syncConfig);

        return new ImportPriceLists(_service, config);
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2Pricelist;
    }
}
