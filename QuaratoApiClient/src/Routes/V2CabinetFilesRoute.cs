/*
 * Moves whole cabinet files as raw bytes through version-2 endpoints: the download is conditional
 * on an optional timestamp, and the upload sends a multipart form.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;

namespace Quarato.ApiClient.Routes
{
    public class V2CabinetFilesRoute : IV2CabinetFilesRoute
    {
        private readonly QuaratoApiClient _client;

        internal V2CabinetFilesRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse<byte[]>> Get(string cabinetId, DateTime? ifUpdatedSince = null)
        {
            // ifUpdatedSince is omitted from the query when null. Any success returns the body
            // bytes unchanged.
            return await _client.Get($"v2/cabinetfiles/{cabinetId}")
                .QueryParam("ifupdatedsince", ifUpdatedSince)
                .ToBytes()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse> Post(string cabinetId, byte[] bytes)
        {
            // The form has a "File" part named cabinet.json holding the bytes and a "CabinetId"
            // text part. The cabinet id is not part of the path.
            return await _client.Post($"v2/cabinetfiles")
                .WithContent(new MultipartFormDataContent
                {
                    {new ByteArrayContent(bytes), "File", "cabinet.json"},
                    {new StringContent(cabinetId), "CabinetId"}
                })
                .Send()
                .ConfigureAwait(false);
        }
    }
}
