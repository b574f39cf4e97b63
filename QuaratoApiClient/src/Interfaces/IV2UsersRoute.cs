using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// Users are picked by UserNo within a cabinet. Key access is not a list argument as in V1; it
    /// has its own route.
    /// </summary>
    public interface IV2UsersRoute
    {
        /// <summary>
        /// Pobiera listę użytkowników z szafy
        /// </summary>
        Task<ApiResponse<IEnumerable<UserModel>>> GetAll(string idcab);
        /// <summary>
        /// Pobiera dane o użytkowniku
        /// </summary>
        Task<ApiResponse<UserModel>> Get(string idcab, int userNo);
        /// <summary>
        /// Dodaje użytkownika do szafy
        /// </summary>
        Task<ApiResponse> Add(AddUserCommand command);
        /// <summary>
        /// Dodaje użytkownika do szafy
        /// </summary>
        Task<ApiResponse> Add(string idcab, UserModel model);
        /// <summary>
        /// Aktualizuje dane o użytkowniku / zmienia uprawnienia
        /// </summary>
        Task<ApiResponse> Update(UpdateUserCommand command);
        /// <summary>
        /// Aktualizuje dane o użytkowniku / zmienia uprawnienia
        /// </summary>
        Task<ApiResponse> Update(string idcab, UserModel model);
        /// <summary>
        /// Usuwa użytkownika z szafy
        /// </summary>
        Task<ApiResponse> Delete(string idcab, int userNo);
    }
}
