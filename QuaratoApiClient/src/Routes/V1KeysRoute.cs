/*
 * Sends version-1 key changes for one cabinet as JSON commands and reports only status, never a
 * body. The model overloads copy the key's name, number, position and tag into a command that
 * carries the cabinet id.
 */
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V1KeysRoute : IV1KeysRoute
    {
        private readonly QuaratoApiClient _client;

        internal V1KeysRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse> Add(AddKeyCommand command)
        {
            // The cabinet id in the path comes from the command.
            return await _client.Post($"cabinets/{command.Idcab}/keys")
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

        public async Task<ApiResponse> Update(UpdateKeyCommandV1 command)
        {
            // Keys are addressed in the path by KeyNumber.
            return await _client.Put($"cabinets/{command.Idcab}/keys/{command.KeyNumber}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Update(string idcab, KeyModel model)
        {
            return await Update(new UpdateKeyCommandV1
            {
                Idcab = idcab,
                Name = model.Name,
                KeyNumber = model.KeyNumber,
                Position = model.Position,
                Tag = model.Tag
            });
        }

        /// <summary>
        /// This path segment is filled from the keyPosition argument.
        /// </summary>
        public async Task<ApiResponse> Delete(string idcab, int keyPosition)
        {
            return await _client.Delete($"cabinets/{idcab}/keys/{keyPosition}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
