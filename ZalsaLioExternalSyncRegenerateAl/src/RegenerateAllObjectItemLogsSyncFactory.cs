/*
 * Plugs the log-regeneration sync into the external sync mechanism. The factory claims configs
 * whose resource type is the regenerate-all-object-item-logs value and builds the sync job for
 * them from injected dependencies.
 */
using System.Net.Http;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs
{
    public class RegenerateAllObjectItemLogsSyncFactory : IExternalSyncFactory
    {
        private readonly ISystemOptions _systemOptions;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ILogger<RegenerateAllObjectItemLogsSync> _logger;

        public RegenerateAllObjectItemLogsSyncFactory
        (
            ISystemOptions systemOptions,
            IHttpClientFactory httpClientFactory,
            ILogger<RegenerateAllObjectItemLogsSync> logger
        )
        {
            this._logger = logger;
            this._systemOptions = systemOptions;
            this._httpClientFactory = httpClientFactory;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is stored as an int, so the enum is cast for the comparison.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.RegenerateAllObjectItemLogs;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Each call returns a new sync that shares the factory's options, HTTP client factory
            // and logger. Nothing from syncConfig is handed to it.
            return new RegenerateAllObjectItemLogsSync(this._systemOptions, this._httpClientFactory, this._logger);
        }
    }
}
