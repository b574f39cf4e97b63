/*
 * Binds the generic endpoint to workorder responses and workorder commands.
 */
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;

namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

public interface IWorkorderEndpoint : IEndpoint<WorkorderResponse, IWorkorderCommands>
{
}
