using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using ZalsaLio.Core.Services.ImportedArticle;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.Articles
{
    /// <summary>
    /// Fetches all Company's articles from the API and imports them to imported article.
    /// </summary>
    public class ImportArticlesIntegration : BaseExternalSync
    {
        private readonly ImportArticlesConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedArticleService _importService;

        public ImportArticlesIntegration(ImportArticlesConfig config, IBjornLundenApiClient client, IImportedArticleService importService)
        {
            _config = config;
            _client = client;
            _importService = importService;
        }

        public override IExternalSyncResult Run()
        {
            // Company details are fetched once per run and shared by every article model, because
            // VAT depends on them. A failing request here ends the run before any article is
            // imported.
            var companyDetails = _client.Get<CompanyResponse>(new Endpoint(_config.Url, $"details")).Result;
            var articlesFromApi = _client.List<ArticleResponse>(new Endpoint(_config.Url, $"article")).Result.ToList();

            if (!articlesFromApi.Any())
            {
                return NoChanges();
            }

            // On resync, all imported articles are deleted only once the API has listed some, and
            // are replaced by them; a failed or empty fetch leaves them as they are.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            foreach (var article in articlesFromApi)
            {
                _importService.Import(new ImportArticleModel(article, companyDetails, _config));
            }

            return CompletedWithChanges();
        }
    }
}
