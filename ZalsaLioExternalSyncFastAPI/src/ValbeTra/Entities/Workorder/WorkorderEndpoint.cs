/*
 * Groups work-order operations for one ValbeTra client; each read of Commands returns a new
 * WorkorderCommands bound to that client.
 */
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

public class WorkorderEndpoint : IWorkorderEndpoint
{
    private readonly ValbeTraClient _valbeTraClient;

    public IWorkorderCommands Commands => new WorkorderCommands(_valbeTraClient);

    public WorkorderEndpoint(ValbeTraClient valbeTraClient)
    {
        _valbeTraClient = valbeTraClient;
    }
}
