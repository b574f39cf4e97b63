/*
 * Imports Business Central items that changed after the configured fetch time into the article
 * service. Run lists the items endpoint, wraps each exportable item in an
 * ImportMelroroArticlesModel and passes it to ImportByArticleNo. It reports changes when at least
 * one import returned true.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.MelroroArticles;

public class ImportMelroroArticles : BaseExternalSync
{
    private readonly ImportMelroroArticlesConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IMelroroArticleService _service;

    public ImportMelroroArticles(
        ImportMelroroArticlesConfig config,
        IBusinessCentralApiClient client,
        IMelroroArticleService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        // The filter compares systemModifiedAt with FetchFrom converted to UTC, so only items
        // modified after that instant come back.
        var endpoint = new Endpoint(_config.Url, "items")
        {
            OdataFilter = new ODataFilter<Item>(DateGreaterThan<Item>.Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime())).Build()
        };

        // Result blocks until the list call has finished.
        var fetch = _client.List<Item>(endpoint).Result;

        var anyChange = false;
        foreach (var item in fetch)
        {
            // Items flagged NoExport are skipped. anyChange stays true once any import reports a
            // change, so a single changed item is enough for CompletedWithChanges.
            if (item.NoExport) continue;
            var model = new ImportMelroroArticlesModel(_config, item);
            if (_service.ImportByArticleNo(model)) anyChange = true;
        }

        if (!anyChange)
        {
            return NoChanges();
        }

        return CompletedWithChanges();
    }
}
