/*
 * Sends version-2 key changes under "v2/cabinets" as JSON commands and reports only status. Unlike
 * version 1, keys are addressed by position in both update and delete paths.
 */
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2KeysRoute : IV2KeysRoute
    {
        private readonly QuaratoApiClient _client;

        internal V2KeysRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse> Add(AddKeyCommand command)
        {
            // The cabinet id in the path comes from the command.
            return await _client.Post($"v2/cabinets/{command.Idcab}/keys")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Add(string idcab, KeyModel model)
        {
            return await Add(new AddKeyCommand
            {
                Idcab = idcab,
                Name = model.Name,
                KeyNumber = model.KeyNumber,
                Position = model.Position,
                Tag = model.Tag
            });
        }

        public async Task<ApiResponse> Update(UpdateKeyCommandV2 command)
        {
            // The path uses Position, not KeyNumber, so both fields of the command must be filled.
            return await _client.Put($"v2/cabinets/{command.Idcab}/keys/{command.Position}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Update(string idcab, KeyModel model)
        {
            // Copies every key field, including position, which becomes part of the path.
            return await Update(new UpdateKeyCommandV2
            {
                Idcab = idcab,
                Name = model.Name,
                KeyNumber = model.KeyNumber,
                Position = model.Position,
                Tag = model.Tag
            });
        }

        public async Task<ApiResponse> Delete(string idcab, int position)
        {
            // A DELETE with no body, addressed by key position.
            return await _client.Delete($"v2/cabinets/{idcab}/keys/{position}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
