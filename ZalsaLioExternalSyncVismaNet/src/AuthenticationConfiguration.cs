/*
 * Maps a sync config's generic parameters to connection settings: Parameter1 is the required URL,
 * Parameter2 and Parameter3 serve as both client id and secret and as username and password, and
 * Parameter4 joins them in the OAuth2 credentials.
 */
namespace ZalsaLio.ExternalSync.VismaNet;

using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders;

using ZalsaLio.ExternalSync.VismaNet.Authentication;

using System;

public class AuthenticationConfiguration : IAuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public AuthenticationConfiguration(ExternalSyncConfig config) => _config = config;

    public string Url => _config.Parameter1
        ?? throw new NullReferenceException("Parameter1 is null");

    public virtual string ClientId => _config.Parameter2;

    public virtual string ClientSecret => _config.Parameter3;

    public virtual string Username => _config.Parameter2;

    public virtual string Password => _config.Parameter3;


    /// <summary>
    /// Builds a new authentication object on every read.
    /// </summary>
    public IAuthentication AuthenticationMethod => new VismaConnect(
            new Oauth2Credentials(ClientId, ClientSecret, _config.Parameter4)
        );
}
