/*
 * Runs one article import. It fetches the articles from FetchFrom onward, which is null on a
 * resync. For each article it fetches the account coding, wraps both in an
 * ImportMelroroArticleModel and passes that to the article service. The run counts as executed
 * when at least one Import call returns true.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.MelroroArticles
{
    public class ImportMelroroArticles : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IMelroroArticleService _importedMelroroArticleService;
        private readonly ImportMelroroArticlesConfig _config;

        public ImportMelroroArticles(IVismaEEkonomiRepository vismaEEkonomiRepository, IMelroroArticleService importedMelroroArticleService, ImportMelroroArticlesConfig config)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedMelroroArticleService = importedMelroroArticleService;
            _config = config;
        }
        public override IExternalSyncResult Run()
        {
            var articles = _vismaEEkonomiRepository.GetArticles(_config.FetchFrom);

            var executed = false;
            foreach (var article in articles)
            {
                // Makes one repository call per article, even when several articles share a
                // CodingId.
                var articleAccounting = _vismaEEkonomiRepository.GetArticleAccountCoding(article.CodingId);
                if (_importedMelroroArticleService.Import(new ImportMelroroArticleModel(article, articleAccounting, _config)))
                    executed = true;
            }

            // Executed stays false when no articles come back or every Import returns false.
            return Completed(executed);
        }
    }
}
