/*
 * Contract for a generic JSON API client. Reads go through an Endpoint and return typed results,
 * either single or as lists. Writes post to a URL string with a typed body, raw HttpContent, no
 * body, or an uploaded file's bytes and name.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Interface
{
    public interface IBjornLundenApiClient
    {
        Task<TResponse> Get<TResponse>(Endpoint endpoint);
        Task<IEnumerable<TResponse>> ListWithPaging<TResponse>(Endpoint endpoint);
        Task<IEnumerable<TResponse>> List<TResponse>(Endpoint endpoint);
        Task<TResponse> Post<TResponse>(string url, System.Net.Http.HttpContent request);
        Task<TResponse> Post<TRequest, TResponse>(string url, TRequest request);
        Task<TResponse> Post<TResponse>(string url);
        Task<TResponse> Upload<TResponse>(string url, byte[] bytes, string fileName);
    }
}
