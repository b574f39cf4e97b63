/*
 * Implements the version 2 key routes by turning each call into an HTTP request under
 * v2/cabinets/{idcab}/keys on the shared client. Reads parse the JSON body into key models, and
 * writes send a command as JSON and return the plain response. The model overloads only copy
 * fields into a command and delegate, so the cabinet id comes from the argument and the position
 * comes from the model. Each await uses ConfigureAwait(false), so continuations do not need the
 * caller's synchronization context.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2KeysRoute : IV2KeysRoute
    {
        /// <summary>
        /// Shared client that builds and sends every request, set once in the constructor.
        /// </summary>
        readonly QuaratoApiClient _client;

        /// <summary>
        /// Internal, so these route objects are created only inside this assembly around the client
        /// they send through.
        /// </summary>
        internal V2KeysRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        /// <summary>
        /// Pobiera listę klawiszy z szafy
        /// </summary>
        public async Task<ApiResponse<IEnumerable<KeyModel>>> GetAll(string idcab)
        {
            return await _client
                .Get($"v2/cabinets/{idcab}/keys/")
                .ToJson<IEnumerable<KeyModel>>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Pobiera dane o klawiszu
        /// </summary>
        public async Task<ApiResponse<KeyModel>> Get(string idcab, int position)
        {
            // The position goes into the path, so cabinet C1 and position 3 give GET
            // v2/cabinets/C1/keys/3.
            return await _client
                .Get($"v2/cabinets/{idcab}/keys/{position}")
                .ToJson<KeyModel>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje klawisz do szafy
        /// </summary>
        public async Task<ApiResponse> Add(AddKeyCommand command)
        {
            return await _client
                .Post($"v2/cabinets/{command.Idcab}/keys")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje klawisz do szafy
        /// </summary>
        public async Task<ApiResponse> Add(string idcab, KeyModel model) => await Add(new AddKeyCommand
        {
            Idcab = idcab,
            Name = model.Name,
            KeyNumber = model.KeyNumber,
            Position = model.Position,
            Tag = model.Tag
        });

        /// <summary>
        /// Uaktualnia dane o klawiszu
        /// </summary>
        public async Task<ApiResponse> Update(UpdateKeyCommand command)
        {
            // The path takes its position from the command, so the command must already carry the
            // position of the key being changed.
            return await _client
                .Put($"v2/cabinets/{command.Idcab}/keys/{command.Position}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Uaktualnia dane o klawiszu
        /// </summary>
        public async Task<ApiResponse> Update(string idcab, KeyModel model) => await Update(new UpdateKeyCommand
        {
            Idcab = idcab,
            Name = model.Name,
            KeyNumber = model.KeyNumber,
            Position = model.Position,
            Tag = model.Tag
        });

        /// <summary>
        /// Usuwa klawisz z szafy
        /// </summary>
        public async Task<ApiResponse> Delete(string idcab, int position)
        {
            // Delete sends no body; the cabinet id and position in the path alone select the key.
            return await _client
                .Delete($"v2/cabinets/{idcab}/keys/{position}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
