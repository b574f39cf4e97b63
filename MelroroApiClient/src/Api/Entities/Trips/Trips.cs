/*
 * Triggers two trip jobs by posting to fixed paths with no request body, using the client's
 * body-less Post overload, which yields ApiResponse<string>. ProcessSpeedLimit can add a
 * maxToProcess query value. Without one, its URL has no query string.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api.Entities.Trips;

internal class Trips : ITripsEndpoints
{
    private readonly ValbeTraClient _valbeTraClient;
    private readonly ILogger _logger;

    internal Trips(ValbeTraClient valbeTraClient, ILogger logger)
    {
        _valbeTraClient = valbeTraClient;
        _logger = logger;
    }

    public async Task<ApiResponse<string>> ProcessGeoshapeRules()
    {
        return await _valbeTraClient.Post($"/v1/trips/ProcessGeoshapeRules");
    }

    public async Task<ApiResponse<string>> ProcessSpeedLimit(int? maxToProcess = null)
    {
        string url = $"/v1/trips/ProcessSpeedLimit";

        if (maxToProcess.HasValue)
        {
            // For example, 50 gives "/v1/trips/ProcessSpeedLimit?maxToProcess=50". An integer
            // needs no escaping.
            url += $@"?maxToProcess={maxToProcess}";
        }

        return await _valbeTraClient.Post(url);
    }
}
