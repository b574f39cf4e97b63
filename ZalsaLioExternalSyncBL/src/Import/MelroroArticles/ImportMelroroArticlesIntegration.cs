/*
 * Runs one article import: fetches the company details, then the article list, and hands each
 * article to the import service wrapped with those details.
 */
using System.Linq;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.MelroroArticles;

public class ImportMelroroArticlesIntegration : BaseExternalSync
{
    private readonly ImportMelroroArticlesConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticlesIntegration(
        ImportMelroroArticlesConfig config,
        IBjornLundenApiClient client,
        IMelroroArticleService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        var detailsEndpoint = new Endpoint(_config.Url, "details");
        // Blocks on the task; the company is fetched once and shared by every article model, and
        // is requested even when the list turns out empty.
        var company = _client.Get<CompanyResponse>(detailsEndpoint).Result;
        
        var articlesEndpoint = new Endpoint(_config.Url, "article");
        var listOfArticles = _client.List<ArticleResponse>(articlesEndpoint).Result.ToList();

        if (!listOfArticles.Any())
        {
            return NoChanges();
        }
        
        foreach (var article in listOfArticles)
        {
            _service.Import(new ImportMelroroArticleModel(article, company, _config));
        }
        
        // Reported whenever the list was non-empty, whatever the service did with each article.
        return CompletedWithChanges();
    }
}
