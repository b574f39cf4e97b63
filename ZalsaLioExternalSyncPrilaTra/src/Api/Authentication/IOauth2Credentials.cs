/*
 * Client-credential values for an OAuth token request; MicrosoftEntraId reads ClientId,
 * ClientSecret, Authority and Scope.
 */
namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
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
