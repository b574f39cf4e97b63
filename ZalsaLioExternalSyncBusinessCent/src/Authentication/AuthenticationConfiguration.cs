/*
 * Reads connection settings out of an ExternalSyncConfig and builds the IAuthentication that
 * BusinessCentralApiClient uses on each request. Parameter1 gives the URL, Parameter2 and
 * Parameter3 the credentials, and Parameter4 names the authentication method, which is parsed into
 * ApiAuthenticationMethod to choose between basic auth and OAuth2.
 */
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.SharedKernel.Oauth2.ClientCredentialProviders;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication.BasicAuth;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.Authentication
{
    /// <summary>
    /// Azure app authentication configuration for common model.
    /// </summary>
    public class AuthenticationConfiguration : IAuthenticationConfiguration
    {
        // Config parameter1 will be containing endpoint url for example: "https://api.businesscentral.dynamics.com/<environment-name>/api/MelroroPortaali/Apis/v1.0/";
        // Client id, client secret are on parameter2, parameter3 respectively
        private readonly ExternalSyncConfig _config;
        public AuthenticationConfiguration(ExternalSyncConfig config)
        {
            _config = config;
        }

        /// <summary>
        /// Throws as soon as it is read if Parameter1 is null; the OAuth2 branch reads it when
        /// building credentials.
        /// </summary>
        public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
        /// <summary>
        /// ClientId and Username both read Parameter2, ClientSecret and Password both read
        /// Parameter3; which pair is used depends only on Parameter4.
        /// </summary>
        public virtual string ClientId => _config.Parameter2;
        public virtual string ClientSecret => _config.Parameter3;
        public virtual string Username => _config.Parameter2;
        public virtual string Password => _config.Parameter3;

        /// <summary>
        /// Parses Parameter4 and builds a new authentication object on every read.
        /// </summary>
        public IAuthentication AuthenticationMethod => CreateAuthenticationMethod(_config.Parameter4);

        private IAuthentication CreateAuthenticationMethod(string parameter)
        {
            // Parsing ignores case, so "oauth2" selects OAuth2; Enum.TryParse also accepts a
            // numeric string such as "7", which passes here and reaches the default branch if it
            // matches no case.
            if(!Enum.TryParse(parameter, true, out ApiAuthenticationMethod value))
            {
                throw new ArgumentException("An invalid authentication code has been configured!");
            }


            switch (value)
            {
                case ApiAuthenticationMethod.BasicAuth:
                    {
                        return new BasicAuthentication(Username, Password);
                    }
                case ApiAuthenticationMethod.OAuth2:
                    {
                        return new MicrosoftEntraId(new Oauth2Credentials(ClientId, ClientSecret, Url));
                    }

                default:
                    {
                        throw new NotImplementedException("An invalid authentication method has been chosen. Currently supported: Basic authentication and OAuth2.0.");
                    }
            }
        }
    }
}
