/*
 * Exposes one fetched project, with its optional customer, as an imported project. Dates are
 * formatted as yyyy-MM-dd strings, the modified time is converted from UTC to local, and the
 * numeric status is translated into a 0/1 closed flag. Fields with no source here are null.
 */
using System;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Projects;

public class ImportProjectModel : IImportedProjectModel
{
    private readonly ProjectAndCustomer _projectAndCustomer;
    private readonly ImportProjectsConfig _config;

    public ImportProjectModel(ProjectAndCustomer projectAndCustomer, ImportProjectsConfig config)
    {
        _projectAndCustomer = projectAndCustomer;
        _config = config;
    }

    public int? Company => _config.CompanyId;
    public string CodeOfProject => _projectAndCustomer.Project.Number;
    public string Name => _projectAndCustomer.Project.Name;
    public string DateOfBeginning => _projectAndCustomer.Project.StartDate.ToString("yyyy-MM-dd");
    /// <summary>
    /// EndDate is optional, so a project without one yields null here.
    /// </summary>
    public string DateOfEnd => _projectAndCustomer.Project.EndDate?.ToString("yyyy-MM-dd");
    public string DateOfClosure => null;
    public string ResponsibleOfProject => null;
    /// <summary>
    /// Customer may be absent, in which case the number is null. The name is read from the project
    /// instead.
    /// </summary>
    public string CustomerNumber => _projectAndCustomer.Customer?.CustomerNumber;
    public string CustomerName => _projectAndCustomer.Project.CustomerName;
    public string OurOrderNumber => null;
    public string CustomerOrderNumber => null;
    public string CustomerReferenceName => _projectAndCustomer.Project.Notes;
    public string Telephone => null;
    public string Fax => null;
    public string NoteAboutWorkplace => null;
    public string NoteAboutWorkplace2 => null;
    public string Note1 => null;
    public string Note2 => null;
    public string Note3 => null;
    public string Note4 => null;
    public string ChartOfAccountsType => null;
    public int? Closed => TranslateClosed(_projectAndCustomer.Project.Status);

    public DateTime? Created => null;

    public DateTime? Modified => _projectAndCustomer.Project.ModifiedUtc?.ToLocalTime();
    public Guid GuidId => Guid.Parse(_projectAndCustomer.Project.Id);
    public int? NoDelete => null;

    /// <summary>
    /// Example: status 2 gives 1 (closed). Status 1, null or any other value such as 5 gives 0
    /// (open).
    /// </summary>
    private static int TranslateClosed(int? status)
    {
        return status switch
        {
            1 => 0, //open
            2 => 1, //closed
            _ => 0
        };
    }
}
