/*
 * Builds article-import jobs. For a matching sync configuration it wraps the settings and creates
 * a token manager for the company's identity endpoint. It then creates a Visma eEkonomi repository
 * that uses that manager and hands both to a new ImportArticles. The article service and token
 * repository are injected once and shared by every job.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Articles
{
    public class ImportArticlesFactory : IExternalSyncFactory
    {
        private readonly IImportedArticleService _importedArticleservice;

        private readonly ITokenRepository _tokenRepository;

        public ImportArticlesFactory(IImportedArticleService importedArticleservice, ITokenRepository tokenRepository)
        {
            _importedArticleservice = importedArticleservice;
            _tokenRepository = tokenRepository;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportArticlesConfig(syncConfig);

            // CompanyId is read here, so a configuration without a company throws at creation,
            // before any request is sent.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);

            var vismaEEkonomiRepository =
                new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);

            return new ImportArticles(vismaEEkonomiRepository, _importedArticleservice, config);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Selects this factory only for the V2 article import resource type.
            return (int)ExternalSyncType.ImportVismaeEkonomiV2Article == externalSyncConfig.ResourceType;
        }
    }
}
