/*
 * Holds the client id, secret and tenant id for a client-credentials token request, and derives
 * from them the tenant's token endpoint address and the scope list.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;

namespace ZalsaLio.ExternalSync.Planon.Authentication;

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
    public string Authority => ZalsaLio.Core.Types.OutsideHost.Url($"https://login.microsoftonline.com/{TenantId}/oauth2/v2.0/token");
    public string[] Scope => new[] { $"api://{ClientId}/.default" };
}
