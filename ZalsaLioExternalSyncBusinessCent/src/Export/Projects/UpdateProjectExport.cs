/*
 * Updates an existing Business Central project from a project sync model flagged as an update.
 * Execute first asks the imported-project service for the project's Guid, using the model's
 * company id and project number. It sets that Guid on the projectsImport endpoint and sends an
 * UpdateProjectRequest with PATCH. The request and the response come back wrapped in an
 * UpdatedProject. There is no catch, so exceptions reach the caller unchanged. Unlike the create
 * mapping, the update sends the working site without truncation and sends no project number.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using System;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;

public class UpdateProjectExport : BaseExport
{
    private readonly IImportedProjectService _importedProjectService;

    public UpdateProjectExport(IImportedProjectService importedProjectService)
    {
        _importedProjectService = importedProjectService;
    }

    protected override int ExternalSyncType { get { return (int)ExternalSyncTypes.BusinessCentral2; } }

    public override bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType.Project && model.IsUpdate();
    }

    public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
    {
        var client = new BusinessCentralApiClient(new AuthenticationConfiguration(externalSyncConfig));
        var projectGuidModel = new GetProjectGuidModel(externalSync);

        // The Guid must be resolved before the endpoint is built, because the PATCH targets that
        // entity.
        var projectId = _importedProjectService.GetGuidId(projectGuidModel);
        var endpoint = new Endpoint(externalSyncConfig.Parameter1, "projectsImport") { EntityGuid = projectId };
        var project = MapToProject(externalSync);
        var result = client.Patch<UpdateProjectRequest, ProjectResponse>(endpoint, project);

        return new UpdatedProject(project, result.Result);
    }

    private static UpdateProjectRequest MapToProject(IExternalSyncModelResult model)
    {
        // A missing root throws here, after the Guid lookup has already run.
        var document = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

        return new UpdateProjectRequest
        {
            WorkingSite = document.Element("str_workingsite")?.Value,
            CustomerNumber = document.Element("str_no")?.Value,
            DateOfBeginning = document.Element("time_start")?.Value,
            DateOfEnd = string.IsNullOrWhiteSpace(document.Element("time_end")?.Value) ? null : document.Element("time_end")?.Value,
            Closed = MapStatus(document.Element("int_status")?.Value),
        };
    }

    /// <summary>
    /// Maps the status the same way as the create export: Closed and Historic give 1, and any other
    /// value, missing or non-numeric input included, gives 0.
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
