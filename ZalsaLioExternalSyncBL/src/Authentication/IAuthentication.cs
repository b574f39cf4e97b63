/*
 * Strategy that takes an HttpClient and asynchronously returns a client prepared for authenticated
 * calls.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BL.Authentication
{
    public interface IAuthentication
    {
        Task<HttpClient> Authenticate(HttpClient client);
    }
}
