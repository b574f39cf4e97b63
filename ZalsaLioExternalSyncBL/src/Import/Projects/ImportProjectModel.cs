/*
 * Maps one project from the API onto the imported project model, taking the company from the
 * config and filtering start and end dates through ValidateDate.
 */
using System;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Projects;

public class ImportProjectModel : IImportedProjectModel
{
    private readonly ProjectResponse _project;
    private readonly ImportProjectsConfig _config;

    public ImportProjectModel(ProjectResponse project, ImportProjectsConfig config)
    {
        _project = project;
        _config = config;
    }

    public string CodeOfProject => _project.Id;
    public int? Company => _config.CompanyId;
    public string Name => _project.Name;
    /// <summary>
    /// Start and stop dates both go through ValidateDate; the closure date is left null.
    /// </summary>
    public string DateOfBeginning => ValidateDate(_project.StartDate);
    public string DateOfEnd => ValidateDate(_project.StopDate);
    public string DateOfClosure => null;
    public string ResponsibleOfProject => _project.ResponsiblePerson;
    public string CustomerNumber => _project.CustomerId;
    public string CustomerName => null;
    public string OurOrderNumber => null;
    public string CustomerOrderNumber => _project.Comment;
    public string CustomerReferenceName => _project.ContactPerson;
    public string Telephone => null;
    public string Fax => null;
    public string NoteAboutWorkplace => null;
    public string NoteAboutWorkplace2 => null;
    public string Note1 => null;
    public string Note2 => null;
    public string Note3 => null;
    public string Note4 => null;
    public string ChartOfAccountsType => null;
    public int? Closed => default(int?);
    /// <summary>
    /// A non-nullable Guid, so this is Guid.Empty rather than null.
    /// </summary>
    public Guid GuidId => default(Guid);
    public int? NoDelete => default(int?);

    /// <summary>
    /// Parses the text with ToNullableDateTime and returns null if it does not parse or falls
    /// before 1 January 2000; otherwise it returns the original string unchanged, not a reformatted
    /// date, so the API's own format is what gets stored.
    /// </summary>
    private static string ValidateDate(string input)
    {
        var date = input.ToNullableDateTime();
        if (!date.HasValue || date.Value < new DateTime(2000, 1, 1))
        {
            return null;
        }

        return input;
    }
}
