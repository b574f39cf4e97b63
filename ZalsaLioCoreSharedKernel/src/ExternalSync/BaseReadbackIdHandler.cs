using System;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Hands each pending read-back of the config's company to the strategy and marks those it
    /// completes. A failure is stored on that row and the loop goes on. True when any completed.
    /// </summary>
    public abstract class BaseReadbackIdHandler<TStrategy> : IExternalSyncReadbackIdHandler where TStrategy : IExternalSyncReadbackIdStrategy
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly TStrategy _strategy;
        private readonly ILogger _logger;

        protected BaseReadbackIdHandler(IExternalSyncService externalSyncService, TStrategy strategy, ILogger logger)
        {
            _externalSyncService = externalSyncService;
            _strategy = strategy;
            _logger = logger;
        }

        public bool Execute(ExternalSyncConfig config)
        {
            var completed = false;
            foreach (var readBack in _externalSyncService.GetReadBacks(config.Company.GetValueOrDefault()))
            {
                try
                {
                    if (_strategy.Execute(config, readBack)?.Completed != true)
                        continue;
                    _externalSyncService.ReadBackCompleted(readBack.ExternalSyncId);
                    completed = true;
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Read-back of external sync {Id} failed: {Message}", readBack.ExternalSyncId, ex.Message);
                    _externalSyncService.Error(new ExternalSyncReadBackIdErrorModel(readBack, ex));
                }
            }
            return completed;
        }
    }
}
