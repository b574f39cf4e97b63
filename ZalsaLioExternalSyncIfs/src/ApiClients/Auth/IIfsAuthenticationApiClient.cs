/*
 * Defines the token request an IFS authentication client makes: a client credentials grant that
 * returns an OpenID token model.
 */
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Auth.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Auth
{
    public interface IIfsAuthenticationApiClient
    {
        Task<OpenIdTokenModel> GetClientCredentialsToken(string clientId, string clientSecret, CancellationToken cancellationToken);
    }
}
