/*
 * Supplies OAuth2 client credentials, taking the tenant from the configured endpoint URL to build
 * the token authority and a fixed scope.
 */
namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public class Oauth2Credentials : IOauth2Credentials
    {
        private readonly string _endpoint;

        public Oauth2Credentials(string clientId, string clientSecret, string endpoint)
        {
            ClientId = clientId;
            ClientSecret = clientSecret;
            _endpoint = endpoint;
        }

        public string ClientId { get; }
        public string ClientSecret { get; }
        public string TenantId => _endpoint.Split('/')[4];

        public string Authority => ZalsaLio.Core.Types.OutsideHost.Url($"https://login.microsoftonline.com/{TenantId}/oauth2/v2.0/token");
        /// <summary>
        /// The .default scope requests the application permissions already granted to this client.
        /// </summary>
        public string[] Scope => new[] { "https://api.businesscentral.dynamics.com/.default" };
    }
}
