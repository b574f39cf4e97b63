/*
 * Picks a sync by type and builds its job. AppliesTo matches the config's ResourceType against the
 * subclass's ExternalSyncType. Create keeps only the injected exports whose AppliesTo(config) is
 * true and wraps them, with the config, in a new ExportHandler whose Run does the work.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Runs the exports of one sync type: Create hands the exports of the config's type to an
    /// ExportHandler.
    /// </summary>
    public abstract class BaseExternalSyncFactory : IExternalSyncFactory
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly ILogger<ExportHandler> _logger;
        private readonly IExport[] _exports;

        protected BaseExternalSyncFactory(IExternalSyncService externalSyncService, ILogger<ExportHandler> logger, IExport[] exports)
        {
            _externalSyncService = externalSyncService;
            _logger = logger;
            _exports = exports;
        }

        protected abstract int ExternalSyncType { get; }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == ExternalSyncType;

        /// <summary>
        /// The exports are filtered here, once per Create. An export whose own type differs from
        /// the config's never sees a row. In the tests, exports of type 376 pass for a config of
        /// type 376.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig) =>
            new ExportHandler(_externalSyncService, _logger, _exports.Where(x => x.AppliesTo(syncConfig)).ToArray(), syncConfig);
    }
}
