/*
 * Wraps the sync command endpoint. InvokeSync packs the given id into a new InvokeSyncCommand and
 * posts it to the fixed invoke-sync path through the shared ValbeTraClient. It returns whatever
 * typed ApiResponse that Post call produces, with no checks or handling added here.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Api.Entities.Sync.Commands.InvokeSync;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api.Entities.Sync;

internal class Sync : ISyncEndpoints
{
    private readonly ValbeTraClient _valbeTraClient;
    private readonly ILogger _logger;

    internal Sync(ValbeTraClient valbeTraClient, ILogger logger)
    {
        _valbeTraClient = valbeTraClient;
        _logger = logger;
    }

    public async Task<ApiResponse<InvokeSyncResponse>> InvokeSync(int id)
    {
        return await _valbeTraClient.Post<InvokeSyncResponse, InvokeSyncCommand>(
            "/v1/sync/commands/invoke-sync",
            new InvokeSyncCommand()
            {
                Id = id
            });
    }
}
