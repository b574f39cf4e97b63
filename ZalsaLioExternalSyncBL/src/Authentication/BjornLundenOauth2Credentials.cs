/*
 * Immutable OAuth2 client-credentials settings. The id, secret and tenant value are fixed at
 * construction, and the token address is resolved through OutsideHost.Url on each read.
 * OAuth2Authentication sends AadTenantId as the "User-Key" header.
 */
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Authentication
{
    public class BjornLundenOauth2Credentials : IBjornLundenOauth2Credentials
    {
        public BjornLundenOauth2Credentials(string clientId, string clientSecret, string aadTenantId)
        {
            ClientId = clientId;
            ClientSecret = clientSecret;
            AadTenantId = aadTenantId;
        }

        public string ClientId { get; }

        public string ClientSecret { get; }

        public string AadTenantId { get; }

        public string Authority => ZalsaLio.Core.Types.OutsideHost.Url("https://apigateway.blinfo.se/auth/oauth/v2/token");

        /// <summary>
        /// Returns a new one-element array on each read.
        /// </summary>
        public string[] Scope => new[] { "" };
    }
}
