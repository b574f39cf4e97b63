/*
 * Builds and runs the Estatelogs service-request import. The factory accepts configs whose
 * resource type is the import-service-requests sync type, then builds a repository from that
 * config's base URL and token. The sync fetches service requests from the configured fetch start
 * and passes each one to the workorder import service. It reports changes when at least one import
 * succeeds, and no changes otherwise, including when nothing was fetched.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi;

namespace ZalsaLio.ExternalSync.Estatelogs.Imports.ServiceRequest
{
    public class ImportEstatelogServiceRequestFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger<EstatelogsRepository> _repositoryLogger;

        public ImportEstatelogServiceRequestFactory(
            IWorkorderImportService workorderImportService,
            ILogger<EstatelogsRepository> repositoryLogger)
        {
            _workorderImportService = workorderImportService;
            _repositoryLogger = repositoryLogger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEstatelogsServiceRequests;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportEstatelogServiceRequestConfig(syncConfig);
            // A new repository is created for each sync, so each one uses its own config's URL and
            // token.
            var estatelogsRepository = new EstatelogsRepository(config.BaseUrl, config.Token, _repositoryLogger);

            return new ImportEstatelogServiceRequest(_workorderImportService, estatelogsRepository, config);
        }
    }

    public class ImportEstatelogServiceRequest : BaseExternalSync
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IEstatelogsRepository _estatelogsRepository;
        private readonly IImportEstatelogServiceRequestConfig _config;

        public ImportEstatelogServiceRequest(
            IWorkorderImportService workorderImportService,
            IEstatelogsRepository estatelogsRepository,
            IImportEstatelogServiceRequestConfig config)
        {
            _workorderImportService = workorderImportService;
            _estatelogsRepository = estatelogsRepository;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // All requests are fetched and materialised before any import starts.
            var iotItems = _estatelogsRepository
                .GetServiceRequests(_config.FetchFrom)
                .ToList();

            var changed = false;
            // An unsuccessful import does not stop the loop; every fetched request is attempted.
            foreach (var item in iotItems)
                if (_workorderImportService.Import(new WorkorderDynamicMappingModel(item, _config)).Success)
                    changed = true;

            if (!changed)
                return NoChanges();

            return CompletedWithChanges();
        }
    }
}
