/*
 * Creates a read-back job from a sync config and passes along the shared sync service and provider
 * strategy.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId
{
    public class BriljantAspReadbackIdFactory : IExternalSyncFactory
    {
        private readonly IExternalSyncService _externalSyncService;
        private readonly IBriljantAspReadbackStrategy _briljantAspReadbackStrategy;

        public BriljantAspReadbackIdFactory(IExternalSyncService externalSyncService, IBriljantAspReadbackStrategy briljantAspReadbackStrategy)
        {
            _externalSyncService = externalSyncService;
            _briljantAspReadbackStrategy = briljantAspReadbackStrategy;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return false;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Parameters 3 to 6 map to the endpoint, username, password and client id, one
            // position later than the supplier invoice import config uses. CompanyId and SyncId
            // are not set here and stay null.
            return new BriljantAspReadBackId(_externalSyncService, _briljantAspReadbackStrategy, config =>
            {
                config.SoapEndpoint(syncConfig.Parameter3);
                config.SoapUsername(syncConfig.Parameter4);
                config.SoapPassword(syncConfig.Parameter5);
                config.ClientId(syncConfig.Parameter6);
            });
        }
    }
}
