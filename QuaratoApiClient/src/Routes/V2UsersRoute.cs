/*
 * Implements the version 2 user routes as HTTP calls under v2/cabinets/{idcab}/users through the
 * shared client. GetAll and Get parse the JSON response into user models, while add, update and
 * delete return the plain response. The model overloads copy only number, name, tag, type and
 * alcohol lock frequency into a command and delegate to the command form. Key access is therefore
 * not sent by these calls and is changed through the accesses route.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2UsersRoute : IV2UsersRoute
    {
        /// <summary>
        /// Shared client used for every request, assigned once in the constructor.
        /// </summary>
        readonly QuaratoApiClient _client;

        /// <summary>
        /// Internal, so only this assembly creates the route around its client.
        /// </summary>
        internal V2UsersRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        /// <summary>
        /// Pobiera listę użytkowników z szafy
        /// </summary>
        public async Task<ApiResponse<IEnumerable<UserModel>>> GetAll(string idcab)
        {
            return await _client
                .Get($"v2/cabinets/{idcab}/users/")
                .ToJson<IEnumerable<UserModel>>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Pobiera dane o użytkowniku
        /// </summary>
        public async Task<ApiResponse<UserModel>> Get(string idcab, int userNo)
        {
            // The user number selects the user in the path, so cabinet C1 and user 7 give GET
            // v2/cabinets/C1/users/7.
            return await _client
                .Get($"v2/cabinets/{idcab}/users/{userNo}")
                .ToJson<UserModel>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje użytkownika do szafy
        /// </summary>
        public async Task<ApiResponse> Add(AddUserCommand command)
        {
            // Only the cabinet id goes into the path; the user number travels in the JSON body.
            return await _client
                .Post($"v2/cabinets/{command.Idcab}/users")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje użytkownika do szafy
        /// </summary>
        public async Task<ApiResponse> Add(string idcab, UserModel model) => await Add(new AddUserCommand
        {
            Idcab = idcab,
            UserNo = model.UserNo,
            Name = model.Name,
            Tag = model.Tag,
            UserType = model.UserType,
            AlcoholLockFrequency = model.AlcoholLockFrequency
        });

        /// <summary>
        /// Aktualizuje dane o użytkowniku / zmienia uprawnienia
        /// </summary>
        public async Task<ApiResponse> Update(UpdateUserCommand command)
        {
            // The user number from the command picks the path, so it must match the user being
            // updated.
            return await _client
                .Put($"v2/cabinets/{command.Idcab}/users/{command.UserNo}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Aktualizuje dane o użytkowniku / zmienia uprawnienia
        /// </summary>
        public async Task<ApiResponse> Update(string idcab, UserModel model) => await Update(new UpdateUserCommand
        {
            Idcab = idcab,
            UserNo = model.UserNo,
            Name = model.Name,
            Tag = model.Tag,
            UserType = model.UserType,
            AlcoholLockFrequency = model.AlcoholLockFrequency
        });

        /// <summary>
        /// Usuwa użytkownika z szafy
        /// </summary>
        public async Task<ApiResponse> Delete(string idcab, int userNo)
        {
            // No body is sent; the cabinet id and user number in the path pick the user to remove.
            return await _client
                .Delete($"v2/cabinets/{idcab}/users/{userNo}")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
