/*
 * Lists, adds and removes key positions in one user's access set, addressing the user by cabinet
 * id and user number.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Quarato.ApiClient.Interfaces
{
    public interface IV2AccessesRoute
    {
        Task<ApiResponse<IEnumerable<int>>> GetAll(string idcab, int userNo);
        Task<ApiResponse> Add(string idcab, int userNo, int position);
        Task<ApiResponse> Delete(string idcab, int userNo, int position);
    }
}
