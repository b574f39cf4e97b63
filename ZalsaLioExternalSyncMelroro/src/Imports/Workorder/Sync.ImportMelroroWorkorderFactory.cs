/*
 * Builds workorder import syncs for stored sync configs whose resource type matches. AppliesTo
 * selects the configs it handles. Create then parses the config and opens a repository with the
 * API address, user name and password from slots 1 to 3. The import service instance is shared by
 * every sync it creates.
 */
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public class ImportMelroroWorkorderFactory : IExternalSyncFactory
    {
        private readonly IValbeTraRepositoryFactory _valbeTraRepositoryFactory;
        private readonly IWorkorderImportService _workorderImportService;

        public ImportMelroroWorkorderFactory(IValbeTraRepositoryFactory valbeTraRepositoryFactory, IWorkorderImportService workorderImportService)
        {
            _valbeTraRepositoryFactory = valbeTraRepositoryFactory;
            _workorderImportService = workorderImportService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Compares the stored int with the enum value cast to int.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportRekylWorkorder;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportMelroroWorkorderConfig(syncConfig);

            return new ImportMelroroWorkorder(_valbeTraRepositoryFactory.Create(config.Api, config.Username, config.Password), _workorderImportService, config);
        }
    }
}
