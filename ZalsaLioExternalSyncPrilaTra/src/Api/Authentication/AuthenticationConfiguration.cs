/*
 * Maps the numbered parameters of an ExternalSyncConfig onto named authentication settings and
 * builds the authenticator selected by Parameter4. Parameter2 and Parameter3 serve both as client
 * id and secret and as username and password, so the same two values feed whichever method is
 * chosen. AuthenticationMethod builds a new authenticator on every read.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.PrilaTra.Api.Authentication
{
    public class AuthenticationConfiguration : IAuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        public AuthenticationConfiguration(ExternalSyncConfig config)
        {
            _config = config;
        }

        /// <summary>
        /// Checked on every read, not at construction: a null Parameter1 throws
        /// NullReferenceException when Url is first used.
        /// </summary>
        public string Url => _config.Parameter1 ?? throw new System.NullReferenceException("Parameter1 is null");
        public virtual string ClientId => _config.Parameter2;
        public virtual string ClientSecret => _config.Parameter3;
        public virtual string Username => _config.Parameter2;
        public virtual string Password => _config.Parameter3;

        public IAuthentication AuthenticationMethod => CreateAuthenticationMethod(_config.Parameter4);

        private IAuthentication CreateAuthenticationMethod(string parameter)
        {
            // Parsing ignores case, so "oauth" selects OAuth; a null or unparsable value throws
            // ArgumentException, while a parsed member with no arm below reaches the
            // NotImplementedException arm.
            if (!Enum.TryParse<ApiAuthenticationMethod>(parameter, true, out var method))
            {
                throw new ArgumentException("An invalid authentication code has been configured!");
            }

            return method switch
            {
                ApiAuthenticationMethod.BasicAuthentication => new BasicAuthentication(Username, Password),
                ApiAuthenticationMethod.OAuth => new MicrosoftEntraId(new Oauth2Credentials(ClientId, ClientSecret, Url)),
                _ => throw new NotImplementedException("An invalid authentication method has been chosen. Currently supported: Basic authentication and OAuth2.0.")
            };
        }
    }
}
