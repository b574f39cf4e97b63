/*
 * Builds supplier import jobs for configs whose ResourceType equals
 * ExternalSyncType.ImportVismaNetSuppliers. Each Create call wraps the sync settings in a new
 * ImportSuppliersConfig and builds a VismaNetApiClient from it. It passes both, with the factory's
 * one supplier service, to a new ImportSuppliers job.
 */
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Suppliers;

public class ImportSuppliersFactory : IExternalSyncFactory
{
    private readonly IImportedSupplierService _service;

    public ImportSuppliersFactory(IImportedSupplierService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetSuppliers;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportSuppliersConfig(syncConfig);
        var client = new VismaNetApiClient(config);

        return new ImportSuppliers(config, client, _service);
    }
}
