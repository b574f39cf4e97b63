using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Auth.Models
{
    /// <summary>
    /// The openid connect token of the keycloak token endpoint, e,g
    /// POST &lt;AuthUrl&gt;/protocol/openid-connect/token
    /// grant_type=client_credentials&amp;client_id=&lt;client id&gt;&amp;client_secret=&lt;client secret&gt;&amp;scope=openid
    /// Response,
    /// {
    ///     "access_token": "eyJhbGciOiJSUzI1NiIsInR5cCI6IkpXVCJ9...",
    ///     "expires_in": 300,
    ///     "token_type": "Bearer"
    /// }
    /// </summary>
    public class OpenIdTokenModel
    {
        [JsonPropertyName("access_token")]
        public string AccessToken { get; set; }

        /// <summary>
        /// Not checked; the Authorization header always uses the Bearer scheme.
        /// </summary>
        [JsonPropertyName("token_type")]
        public string TokenType { get; set; }

        /// <summary>
        /// Token lifetime in seconds from when it is issued
        /// </summary>
        [JsonPropertyName("expires_in")]
        public int ExpiresIn { get; set; }
    }
}
