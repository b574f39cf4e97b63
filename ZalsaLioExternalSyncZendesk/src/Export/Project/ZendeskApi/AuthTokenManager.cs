/*
 * Supplies bearer tokens for Zendesk calls made on behalf of one company. GetAccessToken reads the
 * stored token from the token repository, keyed by company id and "Zendesk". It returns the stored
 * token while it is still valid, and otherwise calls RefreshToken and saves the result before
 * returning it. RefreshToken posts to /oauth/tokens on the configured base URL using the client
 * credentials. Any failure during the refresh call is wrapped in a ZendeskException carrying the
 * request URI, status and response text. The small model classes are the repository keys and the
 * refresh request body.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;

namespace ZalsaLio.ExternalSync.Zendesk.Export.Project.ZendeskApi
{
    /// <summary>
    /// The lower-case property names match the token JSON, so Newtonsoft fills this type without
    /// attributes. The same shape is serialized back into the repository after a refresh.
    /// </summary>
    public class AuthToken
    {
        public string access_token { get; set; }
        public string refresh_token { get; set; }
        public string token_type { get; set; }
        public string scope { get; set; }
        public int refresh_token_expires_in { get; set; }
        public int? expires_in { get; set; }
    }
    public class AuthTokenManager
    {
        private readonly ExportProjectSyncConfig _config;
        private readonly ITokenRepository _tokenRepository;
        private readonly ILogger<AuthTokenManager> _logger;
        private readonly int _companyId;

        private const string ExternalSystem = "Zendesk";
        private const int EXPIRE_MARGIN_IN_SECONDS = 120;

        public AuthTokenManager(ExportProjectSyncConfig config, int companyId, ITokenRepository tokenRepository, ILogger<AuthTokenManager> logger)
        {
            _config = config;
            _companyId = companyId;
            _tokenRepository = tokenRepository;
            _logger = logger;
        }

        public string GetAccessToken()
        {
            // The lifetime given to the repository comes from expires_in, or refresh_token_expires_in when absent.
            var savedTokenResult = _tokenRepository.GetToken<AuthToken>(new GetTokenModel(_companyId, ExternalSystem), token => TimeSpan.FromSeconds(token.expires_in ?? token.refresh_token_expires_in));
            // Without a stored token there is no refresh_token to use, so the method throws
            // instead of attempting a refresh.
            if (savedTokenResult.Token == null)
            {
                throw new ApplicationException("Zendesk: external_sync_token 'Zendesk' not found.");
            }
            
            // A null expiry always triggers a refresh. The comparison uses local time, so a
            // token expiring at 10:00:00 is used until 09:58:00.
            if (savedTokenResult.Expires.HasValue && savedTokenResult.Expires.Value.AddSeconds(-EXPIRE_MARGIN_IN_SECONDS) >= DateTime.Now)
            {
                return savedTokenResult.Token.access_token;
            }

            var newToken = RefreshToken(savedTokenResult.Token);
            // The refreshed token is saved before returning, so the next call reads it from the
            // repository instead of refreshing again.
            _tokenRepository.AddToken(new AddTokenModel(_companyId, ExternalSystem, JsonConvert.SerializeObject(newToken)));
            return newToken.access_token;
        }

        /// <summary>
        /// Sends the refresh_token both in the query string and in the JSON body, authorizing the
        /// request with the old access token as bearer.
        /// </summary>
        private AuthToken RefreshToken(AuthToken token)
        {
            var jsonString = JsonConvert.SerializeObject(new RefreshTokenModel() { grant_type = "refresh_token", refresh_token = token.refresh_token, client_id = _config.ClientId, client_secret = _config.ClientSecret });

            var client = new HttpClient();
            client.BaseAddress = new Uri(_config.BaseUrl);
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token.access_token);
            // These start as null so the catch block can report whatever was captured. For
            // example, a connection failure leaves all three null.
            string responseStatus = null;
            string responseData = null;
            string requestUri = null;
            try
            {
                var requestMessage = new HttpRequestMessage()
                {
                    Method = HttpMethod.Post,
                    RequestUri = new Uri("/oauth/tokens?grant_type=refresh_token&refresh_token=" + token.refresh_token, UriKind.Relative),
                    Content = new StringContent(jsonString, Encoding.UTF8, "application/json")
                };
                var response = client.SendAsync(requestMessage).GetAwaiter().GetResult();
                // GetLeftPart(UriPartial.Path) drops the query string, so the refresh_token in the
                // URI is not copied into the exception data.
                requestUri = response.RequestMessage?.RequestUri?.GetLeftPart(UriPartial.Path);
                responseStatus = response.StatusCode.ToString();
                responseData = response.Content?.ReadAsStringAsync().GetAwaiter().GetResult();

                // The status check runs after the body is read, so an error response's text still
                // reaches the exception data.
                response.EnsureSuccessStatusCode();
                if (string.IsNullOrEmpty(responseData))
                {
                    throw new InvalidOperationException("Get an empty response while trying to refresh Zendesk token.");
                }
                return JsonConvert.DeserializeObject<AuthToken>(responseData);
            }
            catch (Exception ex)
            {
                // Wraps every failure in this block, including the status check, the
                // empty-response check and deserialization, in a ZendeskException.
                throw new ZendeskException("Error calling Zendesk API", ex)
                {
                    Data =
                    {
                        ["RequestUri"] = requestUri,
                        ["ResponseStatus"] = responseStatus,
                        ["ResponseData"] = responseData,
                    }
                };
            }
        }
    }

    /// <summary>
    /// Save request for a refreshed token. The constructor leaves Expires unset.
    /// </summary>
    public class AddTokenModel : ITokenDto
    {
        public int CompanyId { get; set; }
        public string ExternalSystem { get; set; }
        public DateTime? Expires { get; set; }
        public string Token { get; set; }

        public AddTokenModel(int companyId, string externalSystem, string token)
        {
            CompanyId = companyId;
            ExternalSystem = externalSystem;
            Token = token;
        }
    }
    public class GetTokenModel : IGetTokenDto
    {
        public int CompanyId { get; set; }
        public string ExternalSystem { get; set; }

        public GetTokenModel(int companyId, string externalSystem)
        {
            CompanyId = companyId;
            ExternalSystem = externalSystem;
        }
    }

    /// <summary>
    /// JSON body of the refresh request. Its property names are serialized as written.
    /// </summary>
    public class RefreshTokenModel
    {
        public string grant_type { get; set; }
        public string refresh_token { get; set; }
        public string client_id { get; set; }
        public string client_secret { get; set; }
    }
}
