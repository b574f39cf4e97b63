/*
 * Lets the sync host pick and build project imports. AppliesTo matches configs whose resource type
 * is the project import type. Create wraps the raw config, builds an API client from that wrapper
 * and returns an ImportProjects that shares this factory's project service.
 */
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Projects;

public class ImportProjectsFactory : IExternalSyncFactory
{
    private readonly IImportedProjectService _service;

    public ImportProjectsFactory(IImportedProjectService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        var resourceType = externalSyncConfig.ResourceType;

        // A null resource type never matches.
        return resourceType.HasValue && resourceType.GetValueOrDefault() == (int)ExternalSyncType.ImportBusinessCentralProjects;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportProjectsConfig(syncConfig);
        var client = new BusinessCentralApiClient(config);
        return new ImportProjects(config, client, _service);
    }
}
