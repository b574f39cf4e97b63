/*
 * Version 1 key writes for a cabinet: add and update take either a command or a cabinet id plus
 * model, and delete takes a position.
 */
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    public interface IV1KeysRoute
    {
        Task<ApiResponse> Add(AddKeyCommand command);
        Task<ApiResponse> Add(string idcab, KeyModel model);
        Task<ApiResponse> Update(UpdateKeyCommandV1 command);
        Task<ApiResponse> Update(string idcab, KeyModel model);
        Task<ApiResponse> Delete(string idcab, int keyPosition);
    }
}
