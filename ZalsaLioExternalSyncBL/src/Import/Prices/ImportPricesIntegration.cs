using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.Prices
{
    public class ImportPricesIntegration : BaseExternalSync
    {
        private readonly ImportPricesConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedPriceService _importService;

        public ImportPricesIntegration(ImportPricesConfig config, IBjornLundenApiClient client, IImportedPriceService importService)
        {
            _config = config;
            _client = client;
            _importService = importService;
        }

        /// <summary>
        /// Imports one row per article and price list pair: 20 articles and 3 price lists give 60
        /// rows.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            // Blocks until the request finishes. All articles come in one list, with no date
            // filter.
            var articles = _client.List<ArticleResponse>(new Endpoint(_config.Url, "article")).Result.ToList();

            var priceLists = PriceListRepository.GetPriceLists();

            // With no articles nothing is imported, and a resync keeps the earlier prices.
            if (!articles.Any())
            {
                return NoChanges();
            }

            // A manual resync clears the company's earlier imported prices once the API has listed
            // articles, so the run replaces them instead of adding to them.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            foreach (var article in articles)
            {
                foreach (var priceList in priceLists)
                {
                    _importService.Import(new ImportPriceModel(article, priceList, _config));
                }
            }

            return CompletedWithChanges();
        }
    }
}
