/*
 * Base class for Planon configurations that maps Parameters 1 to 6 to the API address,
 * credentials, tenant and keys. ClientId and Username both read Parameter2, and ClientSecret and
 * Password both read Parameter3. AuthenticationMethod builds new credentials, with Parameter4 as
 * the tenant, on every access.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.__ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.Planon;

public class PlanonAuthenticationConfiguration : IAuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    protected PlanonAuthenticationConfiguration(ExternalSyncConfig config)
    {
        _config = config;
    }

    /// <summary>
    /// Throws only when Parameter1 is null; an empty string is returned as it is.
    /// </summary>
    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    public virtual string ClientId => _config.Parameter2;
    public virtual string ClientSecret => _config.Parameter3;
    public virtual string Username => _config.Parameter2;
    public virtual string Password => _config.Parameter3;
    public IAuthentication AuthenticationMethod => new MicrosoftEntraId(new Authentication.Oauth2Credentials(ClientId, ClientSecret, _config.Parameter4));
    public string PlanonSubscriptionKey => _config.Parameter5;
    public string PlanonApiKey => _config.Parameter6;
}
