/*
 * Gives the imported-project lookup a company id and a project number taken from a sync model,
 * with the project number read from the XML element str_project.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedProject;
using System.Collections.Generic;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;
public class GetProjectGuidModel : IProjectGuidIdModel
{
    private readonly IExternalSyncModelResult _model;


    public GetProjectGuidModel(IExternalSyncModelResult model)
    {
        _model = model;
    }

    /// <summary>
    /// A model without a company id reports 0.
    /// </summary>
    public int CompanyId => _model.CompanyId.GetValueOrDefault(0);

    public string ProjectNumber => _model.Data.Root.Element("str_project")?.Value;
}
