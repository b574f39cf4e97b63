/*
 * Extension method so callers can write client.UsingAuthentication(provider) in a chain. It only
 * awaits the provider's Authenticate, which in the providers here sets headers on the same client
 * and returns it.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.Core.SharedKernel.Oauth2
{
    public static class HttpClientExtension
    {
        public static async Task<HttpClient> UsingAuthentication(this HttpClient client, IAuthentication authentication)
        {
            return await authentication.Authenticate(client);
        }
    }
}
