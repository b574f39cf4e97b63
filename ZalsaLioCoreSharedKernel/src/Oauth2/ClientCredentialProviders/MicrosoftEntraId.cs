/*
 * Adds bearer authentication to an HttpClient using the client credentials flow. Each instance
 * caches one token result and fetches a new one only when none is cached or ExpiresOn has passed.
 * It then sets the Bearer header on the given client and makes sure a JSON Accept entry is
 * present, returning the same client.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Microsoft.Identity.Client;

namespace ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders
{
    public class MicrosoftEntraId : IAuthentication
    {
        private readonly IOauth2Credentials _credentials;
        private AuthenticationResult _authentication;

        public MicrosoftEntraId(IOauth2Credentials credentials)
        {
            _credentials = credentials;
        }
        
        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            if (_authentication == null || _authentication.ExpiresOn < DateTime.Now)
            {
                _authentication = await GetAccessToken();
            }

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _authentication.AccessToken);
            var jsonAccept = new MediaTypeWithQualityHeaderValue("application/json");
            // Checked first so that repeated calls on the same client do not add duplicate Accept
            // entries.
            if (!client.DefaultRequestHeaders.Accept.Contains(jsonAccept))
            {
                client.DefaultRequestHeaders.Accept.Add(jsonAccept);
            }
            
            return client;
        }

        private async Task<AuthenticationResult> GetAccessToken()
        {
            // Authority must parse as an absolute URI, or the Uri constructor throws. The true
            // argument turns on authority validation.
            var tenantUri = new Uri(_credentials.Authority);
            // A new confidential client application is built on every refresh, so its internal
            // token cache is not reused between refreshes; reuse relies on the _authentication
            // field.
            var confidentialClient = ConfidentialClientApplicationBuilder
                .Create(_credentials.ClientId)
                .WithClientSecret(_credentials.ClientSecret)
                .WithAuthority(tenantUri, true)
                .Build();

            return await confidentialClient.AcquireTokenForClient(_credentials.Scope).ExecuteAsync();
        }
    }
}
