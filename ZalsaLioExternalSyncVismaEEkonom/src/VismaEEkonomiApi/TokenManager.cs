/*
 * Supplies OAuth access tokens for one company and keeps them in a token repository keyed by
 * company id and the "vismaonline" system name. GetAccessToken reads the stored token. If none
 * exists, it exchanges the static AuthorizationCode for a first token; if the stored one is near
 * expiry, it posts the refresh token instead. In both cases the new reply is saved as JSON before
 * its access token is returned. Both exchanges post form fields to /connect/token with Basic
 * authorization built from the caller's Base64 client credentials.
 */
using Newtonsoft.Json;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using System;
using System.Collections.Specialized;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi
{
    /// <summary>
    /// https://github.com/merit-erp-public/api-examples/blob/master/oauth2_auth_code.php
    /// </summary>
    /// 

    public class TokenManager : RestApiCaller, ITokenManager
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly string _redirectUri;
        private readonly int _companyId;
        private const string ExternalSystem = "vismaonline";
        /// <summary>
        /// Static, so it is shared by every instance. It must be set before the first
        /// GetAccessToken call for a company that has no stored token, because that path reads it
        /// to request the first token.
        /// </summary>
        public static string AuthorizationCode { private get; set; }

        public TokenManager(string baseUrl, int companyId, ITokenRepository tokenRepository, string redirectUri = ""
            ) : base(baseUrl)
        {
            _companyId = companyId;
            _tokenRepository = tokenRepository;
            _redirectUri = redirectUri;
        }

        #region Implementation of ITokenManager

        public string GetAccessToken(string clientAuthBase64, int expireMarginSeconds = 120)
        {
            // The lambda tells the repository how long a stored token lives, taken from its
            // expires_in seconds.
            ITokenDtoResult <RefreshToken> dtoResult = _tokenRepository.GetToken<RefreshToken>(new GetTokenDto(_companyId, ExternalSystem),
                t => TimeSpan.FromSeconds(t.expires_in));


            if (dtoResult.Token == null)
            {
                // Without a redirect address the first authorization cannot be requested, so a
                // missing token is reported as an exception instead.
                if (string.IsNullOrWhiteSpace(_redirectUri))
                {
                    throw new ApplicationException($"Token for {ExternalSystem} companyId: {_companyId} not initialized.");
                }

                return InitializeAccessToken(clientAuthBase64, _redirectUri);
            }

            // Example: Expires 12:00:00 with margin 120 reuses the stored token until 11:58:00.
            // From then on, or when Expires has no value, the refresh branch runs.
            if (dtoResult.Expires.HasValue && dtoResult.Expires.Value.AddSeconds(-expireMarginSeconds) >= DateTime.Now)
            {
                return dtoResult.Token.access_token;
            }
            var token = RefreshToken(clientAuthBase64, dtoResult.Token.refresh_token);
            // Storing the whole reply as JSON keeps its new refresh_token for the next refresh.
            _tokenRepository.AddToken(new TokenDto(_companyId, ExternalSystem, DateTime.Now, JsonConvert.SerializeObject(token)));
            return token.access_token;
        }


        /// <summary>
        /// Refresh-token grant. It returns the token endpoint's reply deserialized as RefreshToken.
        /// </summary>
        private RefreshToken RefreshToken(string clientAuth, string refreshToken)
        {
            var values = new NameValueCollection
            {
                {"grant_type", "refresh_token"},
                {"refresh_token", refreshToken}
            };
            const string tokenPath = "/connect/token";


            return PostData<RefreshToken>(new PostRequestByNameValueCollection(tokenPath,
                new HeaderAuthorization("Basic", clientAuth), values));
        }

        private string InitializeAccessToken(string clientAuth, string redirectUri)
        {
            string code = AuthorizationCode;
            var token = AuthorizeApplication(clientAuth, code, redirectUri);
            // The literal equals ExternalSystem, so the first token is stored under the same key
            // that GetAccessToken reads.
            _tokenRepository.AddToken(new TokenDto(_companyId, "vismaonline", DateTime.Now, JsonConvert.SerializeObject(token)));
            return token.access_token;
        }

        /// <summary>
        /// Authorization-code grant. The redirect_uri sent here is the one given to the
        /// constructor.
        /// </summary>
        private RefreshToken AuthorizeApplication(string clientAuth, string code, string redirectUri)
        {
            var values = new NameValueCollection
            {
                {"grant_type", "authorization_code"},
                {"code", code},
                {"redirect_uri", redirectUri}
            };
            const string tokenPath = "/connect/token";


            return PostData<RefreshToken>(new PostRequestByNameValueCollection(tokenPath,
                new HeaderAuthorization("Basic", clientAuth), values));
        }
        #endregion
    }
}
