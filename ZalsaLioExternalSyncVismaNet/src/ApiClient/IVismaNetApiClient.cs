/*
 * Contract for the HTTP-style client that the sync code uses to reach the remote API. It offers
 * typed get and list calls, and posts that return a string, a bool or a typed response. It also
 * offers put, delete, and attachment download and upload. Every call takes an Endpoint, and the
 * request and response shapes are chosen by generic type parameters.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    public interface IVismaNetApiClient
    {
        Task<TResponse> Get<TResponse>(Endpoint endpoint);

        Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint);

        Task<bool> PostAction(Endpoint endpoint);

        Task<string> Post<TRequest>(Endpoint endpoint, TRequest request);

        Task Put<TRequest>(Endpoint endpoint, TRequest request);

        Task Delete(Endpoint endpoint);

        Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request);

        /// <summary>
        /// Attachments are downloaded as raw bytes, and upload accepts either an Attachment or raw
        /// bytes with a file name.
        /// </summary>
        Task<byte[]> DownloadAttachment(Endpoint endpoint, VismaNetApiClient.Attachment attachment);

        Task UploadAttachment(Endpoint endpoint, VismaNetApiClient.Attachment attachment);

        Task UploadAttachment(Endpoint endpoint, byte[] bytes, string fileName);
    }
}
