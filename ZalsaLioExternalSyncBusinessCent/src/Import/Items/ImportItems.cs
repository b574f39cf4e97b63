/*
 * Runs a Business Central item import into the company's imported articles. On a resync it deletes
 * all stored articles for the company first. It then lists the items endpoint, filtered on
 * systemModifiedAt against FetchFrom in UTC, and imports each item through an ImportItemsModel.
 * Completed receives true only if at least one item was imported.
 */
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Items
{
    public class ImportItems : BaseExternalSync
    {
        private readonly ImportItemsConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedArticleService _service;

        public ImportItems(ImportItemsConfig config, IBusinessCentralApiClient client, IImportedArticleService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
                _service.DeleteAll(_config.CompanyId);

            const string path = "items";
            var url = new Endpoint(_config.Url, path)
            {
                OdataFilter = new ODataFilter<Item>(
                DateGreaterThan<Item>.Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime()))
            .Build()
            };

            // Result blocks the calling thread until the whole list has been fetched. Any
            // exception from the call surfaces wrapped in an AggregateException.
            var imports = _client.List<Item>(url).Result;

            var hasResult = false;
            foreach (var item in imports)
            {
                _service.Import(new ImportItemsModel(_config, item));
                hasResult = true;
            }

            return Completed(hasResult);
        }
    }
}
