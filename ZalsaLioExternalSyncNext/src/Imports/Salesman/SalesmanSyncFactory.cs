/*
 * Builds a SalesmanSync for any sync config of type ImportNextSalesman. Create wraps the raw
 * config in a SalesmanSyncConfig and fetches an API token through NextTokenProvider and the shared
 * token repository. It then hands a new NextApi, the injected import and access services, and the
 * logger to the sync. Every Create call produces its own config, token and API client.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Next.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Next.Imports.Salesman
{
    public class SalesmanSyncFactory : IExternalSyncFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly ILogger<SalesmanSync> _logger;

        public SalesmanSyncFactory(ITokenRepository tokenRepository, ISalesmanImportService salesmanImportService,
            IAccessService accessService, ILogger<SalesmanSync> logger)
        {
            _tokenRepository = tokenRepository;
            _salesmanImportService = salesmanImportService;
            _accessService = accessService;
            _logger = logger;
        }

        /// <summary>
        /// Matching is done only on ResourceType, compared to the enum value cast to int.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportNextSalesman;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new SalesmanSyncConfig(syncConfig);
            var tokenProvider = new NextTokenProvider(config, _tokenRepository);
            // .Result blocks until the token task finishes, so a token failure surfaces from
            // Create, before any sync is built.
            var token = tokenProvider.GetToken(config.Password).Result;

            return new SalesmanSync(new NextApi(config, token), _salesmanImportService, _accessService, config,
                _logger);
        }
    }
}
