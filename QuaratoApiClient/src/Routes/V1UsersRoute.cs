/*
 * Manages version-1 cabinet users. Each add or update carries the user's key-tag accesses inside
 * the same command body. All methods report only status.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V1UsersRoute : IV1UsersRoute
    {
        private QuaratoApiClient _client;

        internal V1UsersRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse> Add(AddUserCommandV1 command)
        {
            // The cabinet id in the path comes from the command.
            return await _client.Post($"cabinets/{command.Idcab}/users")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Copies the user fields from the model and attaches the given key tags as the user's
        /// accesses.
        /// </summary>
        public async Task<ApiResponse> Add(string idcab, UserModel model, IEnumerable<string> keyTagAccesses)
        {
            return await Add(new AddUserCommandV1
            {
                Idcab = idcab,
                UserNo = model.UserNo,
                Name = model.Name,
                Tag = model.Tag,
                AlcoholLockFrequency = model.AlcoholLockFrequency,
                UserType = model.UserType,
                KeyTagAccesses = keyTagAccesses
            });
        }

        public async Task<ApiResponse> Update(UpdateUserCommandV1 command)
        {
            // The user is addressed by UserNo from the command, which is also sent as the body.
            return await _client.Put($"cabinets/{command.Idcab}/users/{command.UserNo}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Update(string idcab, UserModel model, IEnumerable<string> keyTagAccesses)
        {
            return await Update(new UpdateUserCommandV1
            {
                Idcab = idcab,
                UserNo = model.UserNo,
                Name = model.Name,
                Tag = model.Tag,
                AlcoholLockFrequency = model.AlcoholLockFrequency,
                UserType = model.UserType,
                KeyTagAccesses = keyTagAccesses
            });
        }

        public async Task<ApiResponse> Delete(string idcab, int userNo)
        {
            // A DELETE with no body, addressed by cabinet id and user number.
            return await _client.Delete($"cabinets/{idcab}/users/{userNo}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
