/*
 * Builds the time-report export job for sync configs whose ResourceType matches
 * ExportMelroroTimereports. Create wraps the raw config in ExportMelroroTimeReportsConfig and asks
 * the injected repository factory for a repository built from its Api, Username and Password. It
 * then hands that repository, the shared workorder service and the config to a new
 * ExportMelroroTimeReports.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public class ExportMelroroTimeReportsFactory : IExternalSyncFactory
    {
        private readonly IValbeTraRepositoryFactory _valbeTraRepositoryFactory;
        private readonly IWorkorderService _workorderService;

        public ExportMelroroTimeReportsFactory(IValbeTraRepositoryFactory valbeTraRepositoryFactory,
            IWorkorderService workorderService)
        {
            _valbeTraRepositoryFactory = valbeTraRepositoryFactory;
            _workorderService = workorderService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
            externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportMelroroTimereports;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportMelroroTimeReportsConfig(syncConfig);

            return new ExportMelroroTimeReports(_valbeTraRepositoryFactory.Create(config.Api, config.Username, config.Password),
                                              _workorderService, config);
        }
    }
}
