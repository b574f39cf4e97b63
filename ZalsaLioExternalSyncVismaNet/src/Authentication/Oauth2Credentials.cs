/*
 * Holds the OAuth2 client credentials for the ERP API connection and supplies the token authority
 * and the scopes to request.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;

namespace ZalsaLio.ExternalSync.VismaNet.Authentication;

public class Oauth2Credentials : IOauth2Credentials
{
    public Oauth2Credentials(string clientId, string clientSecret, string tenantId)
    {
        ClientId = clientId;
        ClientSecret = clientSecret;
        TenantId = tenantId;
    }

    public string ClientId { get; }
    public string ClientSecret { get; }
    public string TenantId { get; }
    public string Authority => ZalsaLio.Core.Types.OutsideHost.Url("https://connect.visma.com/connect/token");
    /// <summary>
    /// A new array is built on each read, so callers can't change the scopes other callers see.
    /// </summary>
    public string[] Scope => new[] { "vismanet_erp_service_api:create", "vismanet_erp_service_api:read", "vismanet_erp_service_api:update" };
}
