/*
 * Builds the cabinet log import job for configs whose ResourceType is CabinetImportLogs, wiring a
 * Quarato client and a ValbeTra client into LogImport.
 */
using System.Net.Http;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

using ZalsaLio.ExternalSync.Quarato.ValbeTra;

using Serilog;

namespace ZalsaLio.ExternalSync.Quarato.Import.Logs
{
    public class LogImportFactory : IExternalSyncFactory
    {
        private ILogger _logger;

        public LogImportFactory(ILogger logger)
        {
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.CabinetImportLogs;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new LogImportConfig(syncConfig);

            // QuaraToApiUrl parses Parameter1, so a malformed URL throws while the job is
            // created rather than while it runs.
            var quaratoApiClientHttpClient = new HttpClient();
            quaratoApiClientHttpClient.BaseAddress = config.QuaraToApiUrl;

            var quaratoApiClient = new global::Quarato.ApiClient.QuaratoApiClientV2(config.QuaraToUsername, config.QuaraToPassword, quaratoApiClientHttpClient);
            // The logger is used only by the ValbeTra client, which logs failed command posts.
            var valbeTraClient = new ValbeTraClient(config.ValbeTraUrl, config.ValbeTraKey, _logger);
            // Unlike the export factory, this passes the config itself to LogImport, which reads
            // the per-cabinet sync key from it for every cabinet.
            return new LogImport(config, valbeTraClient, quaratoApiClient);
        }
    }
}
