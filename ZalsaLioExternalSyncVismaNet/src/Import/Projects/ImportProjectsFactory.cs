/*
 * Builds project import jobs for configs whose ResourceType equals
 * ExternalSyncType.ImportVismaNetProjects. Each Create call makes a new config and API client from
 * the sync settings, and every ImportProjects job it returns shares the factory's single project
 * service.
 */
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Projects;

public class ImportProjectsFactory : IExternalSyncFactory
{
    private readonly IImportedProjectService _service;

    public ImportProjectsFactory(IImportedProjectService service)
    {
        _service = service;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetProjects;

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportProjectsConfig(syncConfig);
        var client = new VismaNetApiClient(config);

        return new ImportProjects(config, client, _service);
    }
}
