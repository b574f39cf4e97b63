/*
 * Read-only OAuth 2 client credentials: client id and secret, tenant, authority and requested
 * scopes.
 */
namespace ZalsaLio.ExternalSync.BL.ApiClient.Interface
{
    public interface IBjornLundenOauth2Credentials
    {
        string ClientId { get; }
        string ClientSecret { get; }
        string AadTenantId { get; }
        string Authority { get; }
        string[] Scope { get; }
    }
}
