/*
 * Builds the profit centre import job for sync configs whose resource type equals
 * ImportVismaNetProfitCenters. Each Create call makes a fresh config wrapper and an API client
 * built from it. The profit centre service held by the factory is shared by every job.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ProfitCenters;

public class ImportProfitCentersFactory : IExternalSyncFactory
{
    private readonly IImportedProfitCenterService _service;

    public ImportProfitCentersFactory(IImportedProfitCenterService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetProfitCenters;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config   = new ImportProfitCentersConfig(syncConfig);
        var client   = new VismaNetApiClient(config);
        return new ImportProfitCenters(config, client, _service);
    }
}
