/*
 * Builds the cabinet configuration export job: for configs whose ResourceType is
 * CabinetConfigurationExport, it reads CabinetExportConfig and wires a Quarato client and a
 * ValbeTra client into ConfigurationExport.
 */
using System.Net.Http;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Quarato.ValbeTra;

using Serilog;

namespace ZalsaLio.ExternalSync.Quarato.Export.Configuration
{
    public class ConfigurationExportFactory : IExternalSyncFactory
    {
        private readonly ILogger _logger;

        public ConfigurationExportFactory(ILogger logger)
        {
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.CabinetConfigurationExport;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new CabinetExportConfig(syncConfig);

            // Quarato's client works on this HttpClient with its BaseAddress set from Parameter1;
            // reading QuaraToApiUrl throws on a malformed URL before any job exists.
            var quaratoApiClientHttpClient = new HttpClient();
            quaratoApiClientHttpClient.BaseAddress = config.QuaraToApiUrl;

            var quaratoApiClient = new global::Quarato.ApiClient.QuaratoApiClientV2(config.QuaraToUsername, config.QuaraToPassword, quaratoApiClientHttpClient);
            var valbeTraClient = new ValbeTraClient(config.ValbeTraUrl, config.ValbeTraKey, _logger);

            return new ConfigurationExport(valbeTraClient, quaratoApiClient, _logger);
        }
    }
}
