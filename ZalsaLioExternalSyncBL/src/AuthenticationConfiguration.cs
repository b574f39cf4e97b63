/*
 * Maps the generic Parameter fields of an ExternalSyncConfig onto named credential properties and
 * builds an OAuth2 authentication from them. ExportSyncConfig extends it with export settings.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.Authentication;
using ZalsaLio.ExternalSync.BL.Authentication.Oauth2;


namespace ZalsaLio.ExternalSync.BL
{
    public class AuthenticationConfiguration: IAuthenticationConfiguration
    {
        protected readonly ExternalSyncConfig Config;

        public AuthenticationConfiguration(ExternalSyncConfig config)
        {
            Config = config;
        }

        /// <summary>
        /// Parameter1 and Parameter2 each back two properties, so ClientId always equals Username
        /// and ClientSecret always equals Password.
        /// </summary>
        public string ClientId => Config.Parameter1;
        public string ClientSecret => Config.Parameter2;
        public string Username => Config.Parameter1;
        public string Password => Config.Parameter2;
        public string AadTenantId => Config.Parameter3;
        public string Url =>  ZalsaLio.Core.Types.OutsideHost.Url("https://apigateway.blinfo.se/bla-api/v1/sp");
        /// <summary>
        /// Builds a new OAuth2Authentication object on every read.
        /// </summary>
        public IAuthentication AuthenticationMethod => new OAuth2Authentication(new BjornLundenOauth2Credentials(ClientId, ClientSecret, AadTenantId));
    }
}
