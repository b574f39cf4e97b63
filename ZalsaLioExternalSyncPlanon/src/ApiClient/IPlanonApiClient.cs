using System.Threading.Tasks;
using ZalsaLio.ExternalSync.Planon.Export.File;

namespace ZalsaLio.ExternalSync.Planon.ApiClient
{
    /// <summary>
    /// The Planon supplier API: an answer other than 2xx throws PlanonApiException.
    /// </summary>
    public interface IPlanonApiClient
    {
        Task<TResponse> Get<TResponse>(Endpoint endpoint);
        Task<TResponse> Post<TRequest, TResponse>(Endpoint endpoint, TRequest request);
        Task Put<TRequest>(Endpoint endpoint, TRequest request);
        Task<bool> UploadFile(Endpoint endpoint, ExportFileRequest file);
    }
}
