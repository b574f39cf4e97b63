/*
 * Token provider for the client credentials flow. It posts the client id, secret, tenant id and a
 * fixed create/read/update scope as a form to Authority, and caches the parsed token. The token is
 * renewed once it is within five minutes of its computed expiry. It is then set as the Bearer
 * header on the caller's HttpClient, along with a JSON Accept entry.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Threading.Tasks;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders
{
    public class VismaConnect : IAuthentication
    {
        private readonly IOauth2Credentials _credentials;
        private AccessTokenResponse _authentication;

        public VismaConnect(IOauth2Credentials credentials)
        {
            _credentials = credentials;
        }

        /// <summary>
        /// Same per-instance caching as PowerOfficeGo, with no locking. Accept is added once per
        /// client.
        /// </summary>
        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            if (_authentication == null || TokenHasExpired())
                _authentication =  await GetAccessToken();

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _authentication.AccessToken);
            var jsonAccept = new MediaTypeWithQualityHeaderValue("application/json");
            if (!client.DefaultRequestHeaders.Accept.Contains(jsonAccept))
                client.DefaultRequestHeaders.Accept.Add(jsonAccept);
            return client;
        }

        private async Task<AccessTokenResponse> GetAccessToken()
        {

            // A separate, disposed client sends the token request. Unlike Basic-auth providers,
            // the credentials travel in the form body, not in headers.
            using var client = new HttpClient();
            // The scope is fixed here rather than taken from the credentials, so every token
            // requests the same three permissions.
            var parameters = new Dictionary<string, string>
            {
                { "grant_type", "client_credentials" },
                { "client_id", _credentials.ClientId },
                { "client_secret", _credentials.ClientSecret },
                { "tenant_id", _credentials.TenantId },
                { "scope", "vismanet_erp_service_api:create vismanet_erp_service_api:read vismanet_erp_service_api:update" }
            };
            var content = new FormUrlEncodedContent(parameters);

            var response = await client.PostAsync(_credentials.Authority, content);
            // The body is read before the status check so that a failure message can include the
            // server's response text.
            var responseContent = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                throw new InvalidOperationException($"Error fetching access token: {response.StatusCode}\n{responseContent}");
            }

            var result = JsonConvert.DeserializeObject<AccessTokenResponse>(responseContent);
            // Expiry is computed in UTC from expires_in at the moment the token is received. For
            // example, 3600 gives now plus one hour.
            result.ExpiryTime = DateTime.UtcNow + TimeSpan.FromSeconds(result.ExpiresIn);

            return result;
        }

        private bool TokenHasExpired()
        {
            // Uses a 300-second margin, so a 3600-second token is renewed after 55 minutes.
            return DateTime.UtcNow >= _authentication.ExpiryTime - TimeSpan.FromSeconds(300);
        }

        private class AccessTokenResponse
        {
            [JsonProperty("access_token")]
            public string AccessToken { get; set; }
            [JsonProperty("expires_in")]
            public int ExpiresIn { get; set; }
            [JsonProperty("token_type")]
            public string TokenType { get; set; }
            [JsonProperty("scope")]
            public string Scope { get; set; }
            
            /// <summary>
            /// Not part of the JSON response; it is set after deserialization from ExpiresIn.
            /// </summary>
            public DateTime ExpiryTime { get; set; }
        }
    }
}
