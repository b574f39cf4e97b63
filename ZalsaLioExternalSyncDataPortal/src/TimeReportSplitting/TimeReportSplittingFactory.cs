/*
 * Plugs time report splitting into the external sync selection. AppliesTo claims configs whose
 * ResourceType is TimeReportSplitting, and Create returns a new TimeReportSplittingSync built from
 * the injected splitting service, splitter factory and logger. The config passed to Create is not
 * used, since the sync fetches its own work from the service.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.TimeReportSplitting;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public class TimeReportSplittingFactory : IExternalSyncFactory
    {
        private readonly ITimeReportSplittingService _timeReportSplittingService;

        private readonly ITimeReportSplitterFactory _timeReportSplitterFactory;

        /// <summary>
        /// Typed to TimeReportSplittingSync so that the sync's log entries carry that category.
        /// </summary>
        private readonly ILogger<TimeReportSplittingSync> _logger;

        public TimeReportSplittingFactory
        (
            ITimeReportSplittingService timeReportSplittingService,
            ITimeReportSplitterFactory timeReportSplitterFactory,
            ILogger<TimeReportSplittingSync> logger
        )
        {
            _timeReportSplittingService = timeReportSplittingService;
            _timeReportSplitterFactory = timeReportSplitterFactory;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
            => externalSyncConfig.ResourceType == (int)ExternalSyncType.TimeReportSplitting;

        public IExternalSync? Create(ExternalSyncConfig externalSyncConfig)
            => new TimeReportSplittingSync(_timeReportSplittingService, _timeReportSplitterFactory, _logger);
    }
}
