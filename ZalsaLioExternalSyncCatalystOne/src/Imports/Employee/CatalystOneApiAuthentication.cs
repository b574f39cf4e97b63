/*
 * Turns the employee import config into the settings an API repository factory needs: a base URL
 * and two credential pairs. One pair is used for reading employees (import) and one for writing
 * back (export). Each credential property builds a new immutable holder from the config every time
 * it is read.
 */
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class CatalystOneApiFactoryModel : ICatalystOneApiFactoryModel
    {
        private readonly ImportCatalysOneEmployeeConfig _config;

        public CatalystOneApiFactoryModel(ImportCatalysOneEmployeeConfig config)
        {
            _config = config;
        }

        public string BaseUrl => _config.BaseUrl;

        public ICatalystOneApiAuthentication ImportAuthentication => new CatalystOneApiAuthentication(_config.ImportClientId, _config.ImportClientSecret);

        public ICatalystOneApiAuthentication ExportAuthentication => new CatalystOneApiAuthentication(_config.ExportClientId, _config.ExportClientSecret);
    }

    public class CatalystOneApiAuthentication : ICatalystOneApiAuthentication
    {
        public CatalystOneApiAuthentication(string clientId, string clientSecret)
        {
            ClientId = clientId;
            ClientSecret = clientSecret;
        }

        public string ClientId { get; }

        public string ClientSecret { get; }
    }
}
