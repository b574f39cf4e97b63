using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// Get, Update and Delete pick a key by its position within a cabinet. The model overloads take
    /// the cabinet id as a separate argument and copy it into the command.
    /// </summary>
    public interface IV2KeysRoute
    {
        /// <summary>
        /// Pobiera listę klawiszy z szafy
        /// </summary>
        Task<ApiResponse<IEnumerable<KeyModel>>> GetAll(string idcab);
        /// <summary>
        /// Pobiera dane o klawiszu
        /// </summary>
        Task<ApiResponse<KeyModel>> Get(string idcab, int position);
        /// <summary>
        /// Dodaje klawisz do szafy
        /// </summary>
        Task<ApiResponse> Add(AddKeyCommand command);
        /// <summary>
        /// Dodaje klawisz do szafy
        /// </summary>
        Task<ApiResponse> Add(string idcab, KeyModel model);
        /// <summary>
        /// Uaktualnia dane o klawiszu
        /// </summary>
        Task<ApiResponse> Update(UpdateKeyCommand command);
        /// <summary>
        /// Uaktualnia dane o klawiszu
        /// </summary>
        Task<ApiResponse> Update(string idcab, KeyModel model);
        /// <summary>
        /// Usuwa klawisz z szafy
        /// </summary>
        Task<ApiResponse> Delete(string idcab, int position);
    }
}
