/*
 * Sends changes to an existing project. It reads the project's XML record and asks the
 * imported-project service for the guid the project already has. It then builds the same payload
 * as the create export and calls the repository's update with that guid. Customer guids come from
 * the imported-customer service, and the config's company id scopes both lookups. The result wraps
 * the payload that was sent.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectUpdateExport : ProjectExportBase, IVismaEEkonomiExportProvider
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedProjectService _importedProjectService;
        private readonly IImportedCustomerService _importedCustomerService;
        private readonly int _companyId;
        
        public ProjectUpdateExport(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedCustomerService importedCustomerService,
            IImportedProjectService importedProjectService, ExportSyncConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedCustomerService = importedCustomerService;
            _importedProjectService = importedProjectService;
            _companyId = config.CompanyId;
        }
        
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            // These three checks run before any payload is built, so a missing root, project
            // number or guid aborts the update without calling the API.
            var root = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
            var projectNumber = root.Element("str_project")?.Value ?? throw new ApplicationException("str_project is null");
            // The guid identifies the target project remotely; a project number the service cannot
            // resolve throws here.
            var guidId = _importedProjectService.GetGuidId(new ProjectGuidIdModel(_companyId, projectNumber))?.ToString() ??
                         throw new ApplicationException("Cannot find guid_id for project.");
            var customerNumber = root.Element("str_no")?.Value;
            
            // A blank customer number skips the customer lookup and leaves CustomerId null, just
            // as in the create export.
            var projectExport = new ProjectExport
            {
                Number = root.Element("str_project")?.Value,
                Name = root.Element("str_workingsite")?.Value,
                StartDate = DateTime.TryParse(root.Element("time_start")?.Value, out var startDate) ? startDate : default,
                EndDate = DateTime.TryParse(root.Element("time_end")?.Value, out var endDate) ? endDate : default(DateTime?),
                Notes = root.Element("str_comment")?.Value,
                Status = ParseStatus(root.Element("int_status")?.Value),
                CustomerId = string.IsNullOrWhiteSpace(customerNumber) ? null : _importedCustomerService.GetGuidId(new CustomerGuidIdModel(_companyId, customerNumber))?.ToString()
            };

            _vismaEEkonomiRepository.UpdateProject(projectExport, guidId);

            return new ProjectExportResult(projectExport);
        }
    }
}
