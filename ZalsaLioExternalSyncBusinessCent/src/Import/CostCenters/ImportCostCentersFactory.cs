/*
 * Selects and builds the cost-centre import. AppliesTo matches ResourceType against
 * ImportBusinessCentralCostCenter. Create builds the config and a new API client from it on each
 * call, then passes both, with the injected profit-centre service, to ImportCostCenters.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CostCenters;

public class ImportCostCentersFactory : IExternalSyncFactory
{
    private readonly IImportedProfitCenterService _service;

    public ImportCostCentersFactory(IImportedProfitCenterService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
        externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralCostCenter;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportCostCentersConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportCostCenters(config, client, _service);
    }
}
