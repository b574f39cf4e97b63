/*
 * Applies HTTP Basic authentication by encoding "username:password" to Base64 once at construction
 * and setting it as the Authorization header of each client passed in.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public class BasicAuthentication : IAuthentication
    {
        private readonly string _headerValue;

        public BasicAuthentication(string username, string password)
        {
            // Encoding.ASCII replaces any non-ASCII character with '?' before the Base64 step.
            _headerValue = System.Convert.ToBase64String(Encoding.ASCII.GetBytes($"{username}:{password}"));
        }

        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", _headerValue);
            return await Task.FromResult(client);
        }
    }
}
