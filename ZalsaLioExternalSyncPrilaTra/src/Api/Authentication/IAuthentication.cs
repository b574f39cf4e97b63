/*
 * Contract for putting credentials on an HttpClient and returning that client ready for requests.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public interface IAuthentication
    {
        Task<HttpClient> Authenticate(HttpClient client);
    }
}
