/*
 * Imports projects. On resync it first deletes the company's imported projects. It then fetches
 * projects with their customers and imports each one through the project service.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Projects;

public class ImportProjects : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedProjectService _importedProjectService;
    private readonly ImportProjectsConfig _config;

    public ImportProjects(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedProjectService importedProjectService, ImportProjectsConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedProjectService = importedProjectService;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _importedProjectService.DeleteAll(_config.CompanyId);
        }

        // FetchFrom is null on resync and otherwise the last sync timestamp.
        IEnumerable<ProjectAndCustomer> projectAndCustomers = _vismaEEkonomiRepository.GetProjects(_config.FetchFrom);

        var importedNewProject = false;

        foreach (ProjectAndCustomer projectAndCustomer in projectAndCustomers)
        {
            // Here the service's boolean result decides the flag. If it returns false for each of
            // three fetched projects, the job completes with false.
            if (_importedProjectService.Import(new ImportProjectModel(projectAndCustomer, _config)))
            {
                importedNewProject = true;
            }
        }


        return Completed(importedNewProject);
    }
}
