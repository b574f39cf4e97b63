/*
 * Hooks the supplier import into the sync framework. AppliesTo matches configs with the supplier
 * import resource type. Create wraps the config in ImportSuppliersConfig, builds an API client
 * over it and returns an ImportSuppliersIntegration that shares the injected supplier service.
 */
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Suppliers;

public class ImportSuppliersFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierService _service;

    public ImportSuppliersFactory(IImportedSupplierService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBjornLundenSuppliers;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportSuppliersConfig(syncConfig);
        var client = new BjornLundenApiClient(config);
        return new ImportSuppliersIntegration(config, client, _service);
    }
}
