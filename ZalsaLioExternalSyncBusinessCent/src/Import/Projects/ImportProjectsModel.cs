/*
 * Adapts one Business Central project and the project import config to the imported-project model.
 * Project number, name, dates, customer number, closed flag and Guid come from the project, and
 * company comes from the config. Every other field is null.
 */
using System;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Projects;

internal class ImportProjectsModel : IImportedProjectModel
{
    private readonly Project _project;
    private readonly ImportProjectsConfig _config;

    public ImportProjectsModel(Project project, ImportProjectsConfig config)
    {
        _project = project;
        _config = config;
    }

    /// <summary>
    /// Throws through the config's CompanyId when the sync config has no company.
    /// </summary>
    public int? Company => _config.CompanyId;
    public string CodeOfProject => _project.ProjectNumber;
    public string Name => _project.Name;
    /// <summary>
    /// The dates pass through as the project's strings unchanged, with no parsing.
    /// </summary>
    public string DateOfBeginning => _project.DateOfBeginning;
    public string DateOfEnd => _project.DateOfEnd;
    public string DateOfClosure => null;
    public string ResponsibleOfProject => null;
    public string CustomerNumber => _project.CustomerNumber;
    public string CustomerName => null;
    public string OurOrderNumber => null;
    public string CustomerOrderNumber => null;
    public string CustomerReferenceName => null;
    public string Telephone => null;
    public string Fax => null;
    public string NoteAboutWorkplace => null;
    public string NoteAboutWorkplace2 => null;
    public string Note1 => null;
    public string Note2 => null;
    public string Note3 => null;
    public string Note4 => null;
    public string ChartOfAccountsType => null;
    /// <summary>
    /// Closed becomes 1 for a closed project and 0 otherwise.
    /// </summary>
    public int? Closed => _project.Closed ? 1 : 0;
    public Guid GuidId => _project.Guid;
    public int? NoDelete => null;
}
