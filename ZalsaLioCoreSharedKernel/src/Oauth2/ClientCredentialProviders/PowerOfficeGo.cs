/*
 * Token provider for the client credentials flow. Authenticate reuses the cached token until 20
 * minutes before its locally computed expiry. Otherwise it posts grant_type=client_credentials to
 * Authority, using Basic auth built from the client id and secret plus a subscription key header
 * filled from TenantId. It then puts the Bearer token and a JSON Accept entry on the caller's
 * client.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders
{
    public class PowerOfficeGo : IAuthentication
    {
        private readonly IOauth2Credentials _credentials;
        private AccessTokenResponse _authentication;

        public PowerOfficeGo(IOauth2Credentials credentials)
        {
            _credentials = credentials;
        }
        
        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            // Fetches a new token when nothing is cached yet or the cached one is inside its
            // refresh margin.
            if (_authentication == null || TokenHasExpired())
                _authentication = await GetAccessToken();

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _authentication.AccessToken);
            // Adds to the existing Accept list only when the entry is not already present.
            var jsonAccept = new MediaTypeWithQualityHeaderValue("application/json");
            if (!client.DefaultRequestHeaders.Accept.Contains(jsonAccept))
                client.DefaultRequestHeaders.Accept.Add(jsonAccept);
            return client;
        }

        private async Task<AccessTokenResponse> GetAccessToken()
        {
            // A separate, disposed client sends the token request, so its Basic header and extra
            // headers never reach the caller's client.
            using var client = new HttpClient();

            var credentials = $"{_credentials.ClientId}:{_credentials.ClientSecret}";
            // For example, id abc and secret xyz become "abc:xyz", which is UTF-8 encoded and then
            // Base64 encoded, as HTTP Basic requires.
            var encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials));

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", encodedCredentials);
            client.DefaultRequestHeaders.Add("Ocp-Apim-Subscription-Key", _credentials.TenantId);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/x-www-form-urlencoded"));

            var content = new FormUrlEncodedContent(new Dictionary<string, string>
            {
                { "grant_type", "client_credentials" }
            });

            var response = await client.PostAsync(_credentials.Authority, content);
            // A non-success status throws with only the status code in the message. The previously
            // cached token, if any, is kept.
            if (!response.IsSuccessStatusCode)
            {
                throw new InvalidOperationException($"Error fetching access token: {response.StatusCode}");
            }

            var result = JsonConvert.DeserializeObject<AccessTokenResponse>(await response.Content.ReadAsStringAsync());
            // Expiry is stamped in UTC when the token is received. For example, expires_in 3600
            // gives now plus one hour.
            result.ExpiryTime = DateTime.UtcNow + TimeSpan.FromSeconds(result.ExpiresIn);

            return result;
        }

        private bool TokenHasExpired()
        {
            // Treats the token as expired 1200 seconds early, so a 3600-second token is renewed
            // after 40 minutes.
            return DateTime.UtcNow >= _authentication.ExpiryTime - TimeSpan.FromSeconds(1200);
        }
        
        private class AccessTokenResponse
        {
            [JsonProperty("access_token")]
            public string AccessToken { get; set; }
            [JsonProperty("expires_in")]
            public int ExpiresIn { get; set; }
            [JsonProperty("token_type")]
            public string TokenType { get; set; }
            
            /// <summary>
            /// Not read from the JSON; it is filled in after deserialization from ExpiresIn.
            /// </summary>
            public DateTime ExpiryTime { get; set; }
        }
    }
}
