using System.Linq;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.Projects;

public class ImportProjectsIntegration : BaseExternalSync
{
    private readonly ImportProjectsConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedProjectService _importService;

    public ImportProjectsIntegration(
        ImportProjectsConfig config,
        IBjornLundenApiClient client,
        IImportedProjectService importService)
    {
        _config = config;
        _client = client;
        _importService = importService;
    }

    public override IExternalSyncResult Run()
    {
        var endpoint = new Endpoint(_config.Url, "project");
        var listOfProjects = _client.List<ProjectResponse>(endpoint).Result.ToList();

        // An empty list reports no changes, and a resync keeps the earlier projects.
        if (!listOfProjects.Any())
        {
            return NoChanges();
        }

        // Clearing runs only once the API has listed some, so a fetch that fails or lists none
        // keeps the company's imported projects.
        if (_config.Resync)
        {
            _importService.DeleteAll(_config.CompanyId);
        }

        foreach (var project in listOfProjects)
        {
            _importService.Import(new ImportProjectModel(project, _config));
        }

        return CompletedWithChanges();
    }
}
