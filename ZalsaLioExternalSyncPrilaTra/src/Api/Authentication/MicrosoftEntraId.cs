/*
 * Authenticates HttpClients with a bearer token from Microsoft Entra ID through the MSAL
 * client-credentials flow. The token result is cached in the instance and reused until its expiry
 * time has passed, after which the next Authenticate call fetches a new one. Each call also makes
 * sure the client accepts JSON.
 */
using Microsoft.Identity.Client;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public class MicrosoftEntraId : IAuthentication
    {
        private readonly IOauth2Credentials _credentials;

        private AuthenticationResult _authentication = null;

        public MicrosoftEntraId(IOauth2Credentials credentials)
        {
            _credentials = credentials;
        }

        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            // The token is renewed only once its expiry is already in the past, not shortly before
            // it.
            if (_authentication == null || _authentication.ExpiresOn < DateTime.Now)
            {
                _authentication = await GetAccessToken();
            }

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _authentication.AccessToken);
            var jsonAccept = new MediaTypeWithQualityHeaderValue("application/json");
            // Prevents adding the JSON media type again when the same client is authenticated more
            // than once.
            if (!client.DefaultRequestHeaders.Accept.Contains(jsonAccept))
            {
                client.DefaultRequestHeaders.Accept.Add(jsonAccept);
            }

            return client;
        }

        private async Task<AuthenticationResult> GetAccessToken()
        {
            var uri = new Uri(_credentials.Authority);
            // Builds a new confidential client application on every fetch; passing true makes MSAL
            // validate the authority URI.
            return await ConfidentialClientApplicationBuilder
                .Create(_credentials.ClientId)
                    .WithClientSecret(_credentials.ClientSecret)
                    .WithAuthority(uri, true)
                        .Build()
                            .AcquireTokenForClient(_credentials.Scope)
                                .ExecuteAsync();
        }
    }
}
