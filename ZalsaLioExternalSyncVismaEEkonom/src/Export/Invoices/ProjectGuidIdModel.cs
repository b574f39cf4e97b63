/*
 * Key of company id and project number, passed to the imported project service to look up that
 * project's GUID.
 */
using ZalsaLio.Core.Services.ImportedProject;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class ProjectGuidIdModel: IProjectGuidIdModel
{
    public int CompanyId { get; }
    public string ProjectNumber { get; }

    public ProjectGuidIdModel(int companyId, string projectNumber)
    {
        CompanyId = companyId;
        ProjectNumber = projectNumber;
    }
}
