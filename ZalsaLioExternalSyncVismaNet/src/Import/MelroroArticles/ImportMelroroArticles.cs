/*
 * Fetches inventory items changed since the configured fetch-from date from the v1/inventory
 * endpoint and hands each one, wrapped in a model with the config, to the article service for
 * import. Run returns NoChanges when nothing comes back and CompletedWithChanges otherwise.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.MelroroArticles;

public class ImportMelroroArticles : BaseExternalSync
{
    private readonly ImportMelroroArticlesConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticles(ImportMelroroArticlesConfig config, IVismaNetApiClient client, IMelroroArticleService service)
    {
        _config  = config;
        _client  = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        var endpoint = new Endpoint(_config.Url, "v1/inventory") { LastModified = _config.FetchFrom };
        // Result blocks until the fetch finishes, and ToList materialises the items so that the
        // emptiness check and the loop both read the same list.
        var list     = _client.List<Inventory>(endpoint).Result.ToList();

        if (list.None())
        {
            return NoChanges();
        }

        foreach (var article in list)
        {
            _service.Import(new ImportMelroroArticlesModel(_config, article));
        }

        return CompletedWithChanges();
    }
}
