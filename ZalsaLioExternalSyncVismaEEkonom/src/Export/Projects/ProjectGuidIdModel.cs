/*
 * Immutable key that pairs a company id with a project number. It is passed to the
 * imported-project service to look up the project's guid.
 */
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedProject;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectGuidIdModel : IProjectGuidIdModel
    {
        public int CompanyId { get; }
        public string ProjectNumber { get; }

        public ProjectGuidIdModel(int companyId, string projectNumber)
        {
            CompanyId = companyId;
            ProjectNumber = projectNumber;
        }
    }
}
