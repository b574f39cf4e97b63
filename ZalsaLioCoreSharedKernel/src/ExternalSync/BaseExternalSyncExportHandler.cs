/*
 * Runs every pending external_sync row of the config's company through a strategy. Execute asks
 * the service only for the object types the strategy lists. Each row then goes through
 * ExportHandler.Export with a closure that calls the strategy, so counting the attempt, completing
 * the row and storing an error work as they do in ExportHandler.Run. The per-row success flag is
 * dropped, since Execute returns nothing.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Exports every pending row of the config's company whose object type the strategy takes.
    /// </summary>
    public abstract class BaseExternalSyncExportHandler<TStrategy> : IExternalSyncExportHandler where TStrategy : IExternalSyncExportStrategy
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly TStrategy _strategy;
        private readonly ILogger _logger;

        protected BaseExternalSyncExportHandler(IExternalSyncService externalSyncService, TStrategy strategy, ILogger logger)
        {
            _externalSyncService = externalSyncService;
            _strategy = strategy;
            _logger = logger;
        }

        public void Execute(ExternalSyncConfig config)
        {
            // A config without a company queries company 0.
            foreach (var externalSync in _externalSyncService.GetExternalSyncsToExecute(new ExternalSyncModel(config.Company.GetValueOrDefault(), _strategy.ExternalSyncObjectTypes)))
            {
                ExportHandler.Export(_externalSyncService, _logger, externalSync, () => _strategy.Execute(config, externalSync));
            }
        }
    }
}
