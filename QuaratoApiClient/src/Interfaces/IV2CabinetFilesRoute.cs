/*
 * Downloads or uploads a cabinet's file as raw bytes; reads accept an optional if-updated-since
 * date.
 */
using System;
using System.Threading.Tasks;

namespace Quarato.ApiClient.Interfaces
{
    public interface IV2CabinetFilesRoute
    {
        Task<ApiResponse<byte[]>> Get(string cabinetId, DateTime? ifUpdatedSince = null);
        Task<ApiResponse> Post(string cabinetId, byte[] bytes);
    }
}
