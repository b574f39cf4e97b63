/*
 * Immutable pair of a company id and a project number, set in the constructor and exposed through
 * IProjectGuidIdModel.
 */
using ZalsaLio.Core.Services.ImportedProject;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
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
