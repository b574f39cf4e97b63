/*
 * Attaches a bearer token and JSON headers to an HttpClient before API calls. Tokens come from a
 * client-credentials POST to the credentials' Authority. They are cached in static fields shared
 * by every instance and guarded by one semaphore, so only one caller checks and refreshes at a
 * time. Each call to Authenticate copies the cached token out under the lock and then sets the
 * headers on the given client.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Authentication.Oauth2
{
    public class OAuth2Authentication:IAuthentication
    {
        private readonly IBjornLundenOauth2Credentials _credentials;
        /// <summary>
        /// Static, so every instance in the process shares one cached token and reuses it until
        /// ExpiresOn passes or other credentials ask for a token.
        /// </summary>
        private static TokenResponse _authentication;
        /// <summary>
        /// Records which credentials the cached token belongs to, as the authority, client id and
        /// secret joined by newlines.
        /// </summary>
        private static string _authenticationKey;
        /// <summary>
        /// Async lock with a count of one; awaiting it, rather than using lock, lets the token
        /// fetch inside be awaited.
        /// </summary>
        private static readonly SemaphoreSlim _authenticationLock = new SemaphoreSlim(1, 1);

        public OAuth2Authentication(IBjornLundenOauth2Credentials credentials)
        {
            _credentials = credentials;
        }

        public async Task<HttpClient> Authenticate(HttpClient client)
        {
            // Set before the first request, since HttpClient rejects Timeout changes once it has
            // sent one; it also applies to the token request.
            client.Timeout = TimeSpan.FromHours(12);

            // A token is fetched only when none is cached for these credentials or its local expiry time has passed.
            var key = _credentials.Authority + "\n" + _credentials.ClientId + "\n" + _credentials.ClientSecret;
            // Local copy, so the headers use the token read under the lock even if another caller
            // replaces the static one right after release.
            TokenResponse authentication;
            await _authenticationLock.WaitAsync();
            try
            {
                if (_authentication == null || _authenticationKey != key || _authentication.ExpiresOn < DateTime.Now)
                {
                    _authentication = await GetAccessToken(client);
                    _authenticationKey = key;
                }
                authentication = _authentication;
            }
            finally
            {
                _authenticationLock.Release();
            }
            
            // Headers are set after the token request, so that request goes out without the bearer
            // header.
            client.DefaultRequestHeaders.Accept.Clear();
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", authentication.AccessToken);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.AcceptCharset.Clear();
            client.DefaultRequestHeaders.AcceptCharset.Add(new StringWithQualityHeaderValue("utf-8"));
            client.DefaultRequestHeaders.Add("User-Key", _credentials.AadTenantId);
            return client;
        }

        /// <summary>
        /// Posts a form with grant_type, client_id and client_secret using the caller's client,
        /// then deserializes the reply body into TokenResponse.
        /// </summary>
        private async Task<TokenResponse> GetAccessToken(HttpClient client)
        {
            var formUrlEncodedContent = new FormUrlEncodedContent(new Dictionary<string, string>{
                {"grant_type", "client_credentials" },
                {"client_id", _credentials.ClientId},
                {"client_secret", _credentials.ClientSecret }});

            var response = await client.PostAsync(_credentials.Authority, formUrlEncodedContent);
            var content = await response.Content.ReadAsStringAsync();
            return JsonConvert.DeserializeObject<TokenResponse>(content);
        }
    }

    /// <summary>
    /// Token reply whose expiry is counted from the moment Json.NET constructs it, which is after
    /// the response has arrived. If it is created at 10:00:00 with expires_in 3600, ExpiresOn is
    /// 11:00:00 local time, and Authenticate fetches a new token on its first call after that. A
    /// missing expires_in gives 0, so the token expires at its creation time.
    /// </summary>
    internal class TokenResponse
    {
        private readonly DateTime _created;

        public TokenResponse()
        {
            _created = DateTime.Now;
        }

        [JsonProperty("access_token")]
        public string AccessToken { get;set; }

        [JsonProperty("token_type")]
        public string TokenType { get; set; }

        [JsonProperty("expires_in")]
        public int ExpiresInSeconds { get; set; }

        [JsonProperty("scope")]
        public string Scope { get; set; }

        public DateTime ExpiresOn => _created.AddSeconds(ExpiresInSeconds);
    }
}
