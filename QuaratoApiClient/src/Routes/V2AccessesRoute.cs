/*
 * Manages version-2 user access rights as key positions addressed entirely by the URL path.
 * Listing returns the positions, and adding or removing one access needs no request body.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;

namespace Quarato.ApiClient.Routes
{
    public class V2AccessesRoute : IV2AccessesRoute
    {
        private readonly QuaratoApiClient _client;

        internal V2AccessesRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse<IEnumerable<int>>> GetAll(string idcab, int userNo)
        {
            // Uses ToJson, so an empty body on success is reported as a failure rather than as an
            // empty list.
            return await _client.Get($"v2/cabinets/{idcab}/users/{userNo}/accesses")
                .ToJson<IEnumerable<int>>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Add(string idcab, int userNo, int position)
        {
            // A POST with no body; the position in the path is the access being granted.
            return await _client.Post($"v2/cabinets/{idcab}/users/{userNo}/accesses/{position}")
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Delete(string idcab, int userNo, int position)
        {
            return await _client.Delete($"v2/cabinets/{idcab}/users/{userNo}/accesses/{position}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
