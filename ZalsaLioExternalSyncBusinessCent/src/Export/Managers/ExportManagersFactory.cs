/*
 * Selects and builds the salesperson export. AppliesTo accepts a configuration only when its
 * ResourceType equals ExportBusinessCentralManagers. Create wraps that configuration, builds a new
 * API client from it on every call, and passes both, with the injected repository, to
 * ExportManagers.
 */
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Managers;

public class ExportManagersFactory: IExternalSyncFactory
{
    private readonly ISalesmanRepository _service;

    public ExportManagersFactory(ISalesmanRepository service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportBusinessCentralManagers;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ExportManagersConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ExportManagers(config, client, _service);
    }
}
