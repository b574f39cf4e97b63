/*
 * Runs one project import. When the config asks for a resync, it first deletes all stored projects
 * for the company. It then fetches projects whose systemModifiedAt is later than FetchFrom in UTC
 * and passes each one to the project service in the order returned. The result reports whether at
 * least one was imported.
 */
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Projects;

public class ImportProjects : BaseExternalSync
{
    private readonly ImportProjectsConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedProjectService _service;

    public ImportProjects(ImportProjectsConfig config, IBusinessCentralApiClient client,
        IImportedProjectService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
            _service.DeleteAll(_config.CompanyId);

        var endpoint = new Endpoint(_config.Url, "projects")
        {
            OdataFilter = new ODataFilter<Project>(DateGreaterThan<Project>
                .Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime())
            ).Build()
        };

        // .Result blocks until the request completes. A failed request surfaces as an
        // AggregateException before any import runs.
        var projects = _client.List<Project>(endpoint).Result;
        
        var hasResults = false;
        
        foreach (var project in projects)
        {
            _service.Import(new ImportProjectsModel(project, _config));

            hasResults = true;
        }

        return Completed(hasResults);
    }
}
