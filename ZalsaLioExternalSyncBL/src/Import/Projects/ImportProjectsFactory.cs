/*
 * Claims sync configs whose resource type is project import and builds the integration, creating a
 * fresh config and API client on each call around the one injected project service.
 */
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;

namespace ZalsaLio.ExternalSync.BL.Import.Projects;

public class ImportProjectsFactory : IExternalSyncFactory
{
    private readonly IImportedProjectService _service;

    public ImportProjectsFactory(IImportedProjectService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // A missing resource type never matches.
        return externalSyncConfig.ResourceType.HasValue
               && externalSyncConfig.ResourceType.GetValueOrDefault() == (int)ExternalSyncResourceType.ImportProjects;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        // The same config object feeds both the client and the integration.
        var config = new ImportProjectsConfig(syncConfig);
        var client = new BjornLundenApiClient(config);
        return new ImportProjectsIntegration(config, client, _service);
    }
}
