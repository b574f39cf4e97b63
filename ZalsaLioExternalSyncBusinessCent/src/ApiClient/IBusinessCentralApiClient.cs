/*
 * Contract for calls to an API addressed by Endpoint values. It has two read methods that return
 * sequences, Post and Patch methods that send a request object and return a typed reply, a PDF
 * download as raw bytes, and an attachment upload that reports success as a bool.
 */
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    public interface IBusinessCentralApiClient
    {
        Task<IEnumerable<TResponse>> Get<TResponse>(Endpoint endpoint);

        Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint);

        Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request);

        Task<TResponse> Patch<TRequest, TResponse>(Endpoint endpoint, TRequest request);

        Task<byte[]> DownloadPdf(Endpoint endpoint);

        Task<bool> UploadAttachment(Endpoint endpoint, Attachment attachment);
    }
}
