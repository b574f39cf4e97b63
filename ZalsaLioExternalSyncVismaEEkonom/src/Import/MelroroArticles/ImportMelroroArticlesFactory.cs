/*
 * Handles sync configs whose ResourceType is the Visma article import. Each Create builds a new
 * config, token manager and API repository from that config. Only the injected article service and
 * token repository are shared between the syncs it creates.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.MelroroArticles
{
    public class ImportMelroroArticlesFactory : IExternalSyncFactory
    {
        private readonly IMelroroArticleService _articleservice;
        private readonly ITokenRepository _tokenRepository;

        public ImportMelroroArticlesFactory(IMelroroArticleService articleservice, ITokenRepository tokenRepository)
        {
            _articleservice = articleservice;
            _tokenRepository = tokenRepository;
        }
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportMelroroArticlesConfig(syncConfig);
            // Reading CompanyId here throws when the config has no company, so nothing is created
            // for such a config.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
            // The repository gets the base URL, the token manager, the client id and the client
            // secret, and it lives only as long as this sync.
            return new ImportMelroroArticles(new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret), _articleservice, config);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ResourceType.ImportArticleVismaEEkonomi;
        }
    }
}
