/*
 * Read-only OAuth2 client settings: id, secret, tenant, authority and an array of scopes.
 */
namespace ZalsaLio.Core.SharedKernel.Oauth2
{
    public interface IOauth2Credentials
    {
        string ClientId { get; }
        string ClientSecret { get; }
        string TenantId { get; }
        string Authority { get; }
        string[] Scope { get; }
    }
}
