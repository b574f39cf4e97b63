/*
 * Imports articles for one company. On a resync it first deletes every previously imported
 * article. It then fetches articles from the configured start point and imports each one together
 * with its account coding. The result reports whether at least one article was imported.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Articles
{
    public class ImportArticles : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedArticleService _importedArticleService;

        private readonly ImportArticlesConfig _config;

        public ImportArticles(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedArticleService importedArticleService, ImportArticlesConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedArticleService = importedArticleService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // Deletion must come before the fetch and import loop, or it would erase the articles
            // just imported.
            if (_config.Resync)
            {
                _importedArticleService.DeleteAll(_config.CompanyId);
            }

            var articles = _vismaEEkonomiRepository.GetArticles(_config.FetchFrom);

            var hasImported = false;

            foreach (var article in articles)
            {
                // One coding request is made per article inside the loop, so the number of
                // requests grows with the number of articles.
                var articleAccountCodings = _vismaEEkonomiRepository.GetArticleAccountCoding(article.CodingId);

                var wasImported = _importedArticleService.Import(new ImportArticleModel(article, articleAccountCodings, _config));

                if (wasImported)
                {
                    hasImported = true;
                }
            }

            // hasImported stays false when the fetch returns nothing or the service imports none
            // of the articles.
            return Completed(hasImported);
        }
    }
}
