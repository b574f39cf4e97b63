/*
 * Named connection and credential settings plus the authenticator they select, as
 * AuthenticationConfiguration fills them from an ExternalSyncConfig.
 */
namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public interface IAuthenticationConfiguration
    {
        string Url { get; }
        string ClientId { get; }
        string ClientSecret { get; }
        string Username { get; }
        string Password { get; }

        IAuthentication AuthenticationMethod { get; }
    }
}
