/*
 * Holds a project create request and its response. DebugData renders them as indented JSON under
 * SENT and RECEIVED headings. All three ids are null, so the create returns no read-back, Guid or
 * update id.
 */
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.Core.Services.ExternalSync;
using System;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;

public class CreatedProject : IExternalSyncExportResult
{
    private readonly CreateProjectRequest _sent;
    private readonly ProjectResponse _received;

    public CreatedProject(CreateProjectRequest sent, ProjectResponse received)
    {
        _sent = sent;
        _received = received;
    }

    public string DebugData => "SENT:" + Environment.NewLine + JsonConvert.SerializeObject(_sent, Formatting.Indented) + Environment.NewLine + Environment.NewLine +
                              "RECEIVED:" + Environment.NewLine + JsonConvert.SerializeObject(_received, Formatting.Indented);
    public int? ReadBackId => null;
    public Guid? GuidId => null;
    public string UpdateId => null;
}
