/*
 * Read-only settings: a URL, client id and secret, username and password, and an IAuthentication
 * instance.
 */
namespace ZalsaLio.Core.SharedKernel.Oauth2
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
