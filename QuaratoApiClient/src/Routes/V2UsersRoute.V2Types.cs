/*
 * Manages version-2 cabinet users without key accesses, which are handled by the access route.
 * Commands are sent as JSON and only status is reported.
 */
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2UsersRoute : IV2UsersRoute
    {
        private readonly QuaratoApiClient _client;

        internal V2UsersRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse> Add(AddUserCommandV2 command)
        {
            // The cabinet id in the path comes from the command.
            return await _client.Post($"v2/cabinets/{command.Idcab}/users")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Add(string idcab, UserModel model)
        {
            // Copies the user fields only; unlike version 1, no key tags are sent.
            return await Add(new AddUserCommandV2
            {
                Idcab = idcab,
                UserNo = model.UserNo,
                Name = model.Name,
                Tag = model.Tag,
                AlcoholLockFrequency = model.AlcoholLockFrequency,
                UserType = model.UserType
            });
        }

        public async Task<ApiResponse> Update(UpdateUserCommandV2 command)
        {
            // The user is addressed by UserNo from the command, which is also sent as the body.
            return await _client.Put($"v2/cabinets/{command.Idcab}/users/{command.UserNo}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Update(string idcab, UserModel model)
        {
            return await Update(new UpdateUserCommandV2
            {
                Idcab = idcab,
                UserNo = model.UserNo,
                Name = model.Name,
                Tag = model.Tag,
                AlcoholLockFrequency = model.AlcoholLockFrequency,
                UserType = model.UserType
            });
        }

        public async Task<ApiResponse> Delete(string idcab, int userNo)
        {
            // A DELETE with no body, addressed by cabinet id and user number.
            return await _client.Delete($"v2/cabinets/{idcab}/users/{userNo}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
