/*
 * The strategy picks this factory for configs whose ResourceType is ImportNextWorkorder. Create
 * reads the settings, gets the bearer token from NextTokenProvider, and passes an authenticated
 * API client, the import service and the config to WorkorderSync.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Next.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Next.Imports.Workorder
{
    /// <summary>
    /// Builds a WorkorderSync with an authenticated Next client for ImportNextWorkorder configs.
    /// </summary>
    public class WorkorderSyncFactory : IExternalSyncFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly IWorkorderImportService _workorderImportService;

        public WorkorderSyncFactory(ITokenRepository tokenRepository, IWorkorderImportService workorderImportService)
        {
            _tokenRepository = tokenRepository;
            _workorderImportService = workorderImportService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportNextWorkorder;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new NextSyncConfig(syncConfig);
            // .Result blocks until the token is read or bought. A failed token request surfaces
            // here as an AggregateException wrapping the HttpRequestException.
            var token = new NextTokenProvider(config, _tokenRepository).GetToken(config.Password).Result;

            return new WorkorderSync(new NextApi(config, token), _workorderImportService, config);
        }
    }
}
