/*
 * Authenticate takes an HttpClient and asynchronously returns an HttpClient.
 */
using System.Threading.Tasks;

namespace ZalsaLio.Core.SharedKernel.Oauth2
{
    public interface IAuthentication
    {
        Task<System.Net.Http.HttpClient> Authenticate(System.Net.Http.HttpClient client);
    }

}
