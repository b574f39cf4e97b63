/*
 * Creates a Business Central project from a new (non-update) project sync model. It maps the XML
 * root into a CreateProjectRequest and posts it to projectsImport for the company code in
 * Parameter1. The request and the response are returned wrapped in a CreatedProject. There is no
 * catch here, so mapping or API exceptions reach the caller unchanged and nothing is recorded. The
 * mapping cuts the working site to 50 characters and sends a blank end date as null. It turns the
 * numeric status into a closed flag of 0 or 1.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using System;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;

public class CreateProjectExport : BaseExport
{
    protected override int ExternalSyncType { get { return (int)ExternalSyncTypes.BusinessCentral2; } }

    public override bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType.Project && !model.IsUpdate();
    }

    public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
    {
        var client = new BusinessCentralApiClient(new AuthenticationConfiguration(externalSyncConfig));
        var endpoint = new Endpoint(externalSyncConfig.Parameter1, "projectsImport");
        var project = MapToProject(externalSync);
        var result = client.Post<CreateProjectRequest, ProjectResponse>(endpoint, project);

        return new CreatedProject(project, result.Result);
    }
    
    private static CreateProjectRequest MapToProject(IExternalSyncModelResult model)
    {
        var document = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
        
        // The end date element is read twice; empty or whitespace-only values become null rather
        // than an empty string.
        return new CreateProjectRequest
        {
            WorkingSite = Truncate(document.Element("str_workingsite")?.Value, 50),
            CustomerNumber = document.Element("str_no")?.Value,
            ProjectNumber = document.Element("str_project")?.Value,
            DateOfBeginning = document.Element("time_start")?.Value,
            DateOfEnd = string.IsNullOrWhiteSpace(document.Element("time_end")?.Value) ? null : document.Element("time_end")?.Value,
            Closed = MapStatus(document.Element("int_status")?.Value),
        };
    }
    
    /// <summary>
    /// Returns null and empty input unchanged. Otherwise it keeps at most maxLength characters; for
    /// example, a 60-character site name keeps its first 50.
    /// </summary>
    private static string Truncate(string value, int maxLength)
    {
        if (string.IsNullOrEmpty(value))
            return value;

        return value.Length <= maxLength ? value : value.Substring(0, maxLength);
    }
    
    /// <summary>
    /// int.TryParse leaves status at 0 when the value is missing or not numeric, so such input is
    /// matched as the number 0. Only Closed and Historic give 1. Lead, Opportunity, PendingProject
    /// and every other value give 0.
    /// </summary>
    private static int MapStatus(string value)
    {
        int.TryParse(value, out int status);
        switch (status)
        {
            case (int)Status.Lead:
            case (int)Status.Opportunity:
            case (int)Status.PendingProject:
                return 0;
            case (int)Status.Closed:
            case (int)Status.Historic:
                return 1;
            default:
                return 0;
        }
    }
}
