/*
 * Builds comment sync jobs for stored configs whose resource type matches. Create parses the
 * config, opens a repository with the credentials from slots 1 to 3, and shares one workorder
 * service across every job it creates.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class SynchronizeMelroroWorkorderCommentsFactory : IExternalSyncFactory
    {
        private readonly IValbeTraRepositoryFactory _valbeTraRepositoryFactory;
        private readonly IWorkorderService _workorderService;

        public SynchronizeMelroroWorkorderCommentsFactory(IValbeTraRepositoryFactory valbeTraRepositoryFactory, IWorkorderService workorderService)
        {
            _valbeTraRepositoryFactory = valbeTraRepositoryFactory;
            _workorderService = workorderService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Compares the stored int resource type with the enum value cast to int and returns
            // false for any other type.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.SyncronizeRekylWorkorderComments;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new SynchronizeMelroroWorkorderCommentsConfig(syncConfig);

            return new SynchronizeMelroroWorkorderComments(_valbeTraRepositoryFactory.Create(config.Api, config.Username, config.Password), _workorderService, config);
        }
    }
}
