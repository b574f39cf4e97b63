/*
 * Adapts one sub-account segment from the remote API to the imported-project shape. The segment
 * value becomes the project code, its description becomes the name, and the company comes from the
 * config. Every other field is fixed to null, and nothing is copied at construction, because each
 * property reads the segment when accessed.
 */
using System;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Projects;

internal class ImportProjectsModel : IImportedProjectModel
{
    private readonly ImportProjectsConfig _config;
    private readonly SpecificSubAccountSegment _project;

    public string? CodeOfProject => _project.Value;
    public int? Company => _config.CompanyId;
    public string? Name => _project.Description;
    public string? DateOfBeginning => null;
    public string? DateOfEnd => null;
    public string? DateOfClosure => null;
    public string? ResponsibleOfProject => null;
    public string? CustomerNumber => null;
    public string? CustomerName => null;
    public string? OurOrderNumber => null;
    public string? CustomerOrderNumber => null;
    public string? CustomerReferenceName => null;
    public string? Telephone => null;
    public string? Fax => null;
    public string? NoteAboutWorkplace => null;
    public string? NoteAboutWorkplace2 => null;
    public string? Note1 => null;
    public string? Note2 => null;
    public string? Note3 => null;
    public string? Note4 => null;
    public string? ChartOfAccountsType => null;
    /// <summary>
    /// Inverts the segment's Active flag: an active segment gives 0 and an inactive one gives 1.
    /// </summary>
    public int? Closed => _project.Active ? 0 : 1;
    /// <summary>
    /// The default for Guid is Guid.Empty, so every imported project carries the same empty id.
    /// </summary>
    public Guid GuidId => default;
    public int? NoDelete => null;

    public ImportProjectsModel(
        ImportProjectsConfig config,
        SpecificSubAccountSegment project)
    {
        _config = config;
        _project = project;
    }
}
