/*
 * Version 1 user writes for a cabinet; add and update carry the user's key accesses as a list of
 * key tags, and delete identifies the user by number.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    public interface IV1UsersRoute
    {
        Task<ApiResponse> Add(AddUserCommandV1 command);
        Task<ApiResponse> Add(string idcab, UserModel model, IEnumerable<string> keyTagAccesses);
        Task<ApiResponse> Update(UpdateUserCommandV1 command);
        Task<ApiResponse> Update(string idcab, UserModel model, IEnumerable<string> keyTagAccesses);
        Task<ApiResponse> Delete(string idcab, int userNo);
    }
}
