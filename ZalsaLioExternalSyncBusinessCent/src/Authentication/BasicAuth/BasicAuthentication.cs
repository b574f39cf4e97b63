/*
 * Implements IAuthentication by setting an HTTP Basic Authorization header from a username and
 * password.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BusinessCentral.Authentication.BasicAuth
{
    /// <summary>
    /// Base64 encoded Basic authentication.
    /// </summary>
    public class BasicAuthentication : IAuthentication
    {
        private readonly string _username;
        private readonly string _password;
        public BasicAuthentication(string username, string password)
        {
            _username = username;
            _password = password;
        }

        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            // The header value is the Base64 of "username:password" encoded as ASCII, so
            // characters outside ASCII become "?"; for example "a" and "b" give "YTpi". It is set
            // on DefaultRequestHeaders, so every later request from this client carries it.
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes($"{_username}:{_password}")));
            return await Task.FromResult(client);
        }
    }
}
