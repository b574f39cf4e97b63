/*
 * Turns a new project's XML record into a project payload, resolves its customer to a guid through
 * the imported-customer service, and sends the payload to the accounting API as a create. The
 * factory hands it a repository already bound to one company's tokens and settings. The config's
 * company id scopes the customer lookup. The result wraps the payload that was sent, not the API's
 * reply.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectCreateExport : ProjectExportBase, IVismaEEkonomiExportProvider
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedCustomerService _importedCustomerService;
        private readonly int _companyId;
        
        public ProjectCreateExport(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedCustomerService importedCustomerService, ExportSyncConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedCustomerService = importedCustomerService;
            _companyId = config.CompanyId;
        }
        
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            // If a date is missing or unparsable, StartDate gets its default value and EndDate
            // stays null; both dates parse with the current culture.
            var projectExport = new ProjectExport
            {
                Number = model.Data.Root.Element("str_project")?.Value,
                Name = model.Data.Root.Element("str_workingsite")?.Value,
                StartDate = DateTime.TryParse(model.Data.Root.Element("time_start")?.Value, out var startDate) ? startDate : default,
                EndDate = DateTime.TryParse(model.Data.Root.Element("time_end")?.Value, out var endDate) ? endDate : default(DateTime?)
            };

            var customerNumber = model.Data.Root.Element("str_no")?.Value;
            // With no customer number, or when the lookup finds no guid, CustomerId stays null and
            // the project is created without a customer.
            if (!string.IsNullOrWhiteSpace(customerNumber))
            {
                projectExport.CustomerId = _importedCustomerService.GetGuidId(new CustomerGuidIdModel(_companyId, customerNumber))?.ToString();
            }
            projectExport.Notes = model.Data.Root.Element("str_comment")?.Value;
            projectExport.Status = ParseStatus(model.Data.Root.Element("int_status")?.Value);

            _vismaEEkonomiRepository.CreateProject(projectExport);

            return new ProjectExportResult(projectExport);
        }
    }
}
