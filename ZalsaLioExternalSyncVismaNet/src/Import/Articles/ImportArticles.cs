/*
 * Pulls inventory items from the Visma.net v1/inventory endpoint and hands each one to the
 * imported-article service for the configured company. Run can first wipe the company's imported
 * articles. It then builds the endpoint with the config's last-modified filter, reads the whole
 * list, and imports each item wrapped in an ImportArticlesModel.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System.Linq;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Articles
{
    public class ImportArticles : BaseExternalSync
    {
        private readonly ImportArticlesConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedArticleService _service;

        public ImportArticles(ImportArticlesConfig config, IVismaNetApiClient client,
            IImportedArticleService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            // Deleting happens before the fetch, so a resync rebuilds the company's articles only
            // from what this run imports.
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            var endpoint = new Endpoint(_config.Url, $"v1/inventory")
            {
                LastModified = _config.FetchFrom
            };

            var response = _client
                .List<Inventory>(endpoint)
                .Result
                .ToList();

            // If None() holds for the fetched list, the import loop is skipped and the run ends
            // with NoChanges.
            if (response.None())
            {
                return NoChanges();
            }

            // Items are imported in the order the client lists them, one service call per item.
            foreach (var inventory in response)
            {
                _service.Import(new ImportArticlesModel(_config, inventory));
            }

            return CompletedWithChanges();
        }
    }
}
