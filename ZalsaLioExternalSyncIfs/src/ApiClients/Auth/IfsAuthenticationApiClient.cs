/*
 * Requests an OpenID Connect access token from the realm's token endpoint using the client
 * credentials grant. The constructor roots the HttpClient at the realm URL.
 * GetClientCredentialsToken posts a form to the relative token path, reads the JSON reply and
 * rejects a reply that has no access token.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Infrastructure.ApiClient;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Auth.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Auth
{
    public class IfsAuthenticationApiClient : AbstractApiClient, IIfsAuthenticationApiClient
    {
        /// <summary>
        /// IFS customer accounts live in a realm, the authentication base URL points at the realm and the
        /// token endpoint is the Keycloak protocol/openid-connect/token path of that realm, e.g
        /// https://customer.ifs.cloud/auth/realms/realmName
        /// </summary>
        public IfsAuthenticationApiClient(HttpClient httpClient, string authUrl) : base(httpClient)
        {
            // Uri resolution appends a relative path after a trailing slash, so
            // .../realms/realmName plus protocol/openid-connect/token keeps realmName. Without the
            // slash, realmName would be replaced by the token path.
            HttpClient.BaseAddress = new Uri(authUrl.EnsureTrailingSlash());
        }

        public async Task<OpenIdTokenModel> GetClientCredentialsToken(string clientId, string clientSecret, CancellationToken cancellationToken)
        {
            var form = new Dictionary<string, object>
            {
                ["grant_type"] = "client_credentials",
                ["client_id"] = clientId,
                ["client_secret"] = clientSecret,
                ["scope"] = "openid"
            };

            var token = await Post("protocol/openid-connect/token")
                .WithForm(form)
                .ToJson<OpenIdTokenModel>(cancellationToken)
                .ConfigureAwait(false);

            // A reply without access_token fails here, with the endpoint URL in the message,
            // rather than becoming an empty bearer token on later requests.
            if (string.IsNullOrWhiteSpace(token.AccessToken))
                throw new InvalidOperationException("The token endpoint " + BaseAddress + "protocol/openid-connect/token returned no access_token.");

            return token;
        }

        private string BaseAddress => HttpClient.BaseAddress?.ToString();
    }
}
