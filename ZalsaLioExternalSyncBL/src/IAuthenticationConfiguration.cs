/*
 * Connection settings: a URL, client and user credentials, and the IAuthentication strategy
 * applied to HTTP clients.
 */
using ZalsaLio.ExternalSync.BL.Authentication;

namespace ZalsaLio.ExternalSync.BL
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
