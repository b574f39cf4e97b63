/*
 * Imports a work order into ValbeTra by posting the command object as JSON to the import endpoint
 * and returning the parsed reply.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

public class ImportWorkorderCommand
{
    public int CompanyId { get; set; }
    public string DefaultProject { get; set; }
    public bool UpdateIfExists { get; set; }
    public string ExternalSystem { get; set; }
    /// <summary>
    /// Newtonsoft serializes this as it is, so its runtime type decides the shape of the JSON sent.
    /// </summary>
    public object Data { get; set; }
    public Dictionary<string, object> DefaultValues { get; set; }
    public bool ExistingProjectRequired { get; set; }
}

public class ImportWorkorderResponse
{
    public ImportResult ImportResult { get; set; }

    public WorkorderResponse Data { get; set; }
}

public class WorkorderCommands : IWorkorderCommands
{
    private readonly ValbeTraClient _valbeTraClient;

    public WorkorderCommands(ValbeTraClient valbeTraClient)
    {
        _valbeTraClient = valbeTraClient;
    }

    public async Task<ImportWorkorderResponse> ImportAsync(ImportWorkorderCommand command)
    {
        // Failures come back as exceptions thrown by ValbeTraClient.Post, not as a value in the
        // response.
        return await _valbeTraClient.Post<ImportWorkorderResponse, ImportWorkorderCommand>("v1/workorder/commands/import", command);
    }
}
