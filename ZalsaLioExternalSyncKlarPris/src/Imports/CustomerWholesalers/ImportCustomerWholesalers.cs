/*
 * Runs one sync pass. It fetches a customer's wholesalers from KlarPris and offers each one to the
 * article service as both an article supplier and an article category. The call to KlarPris blocks
 * until its reply arrives. An empty list ends the run with NoChanges. Otherwise the run completes,
 * with refresh set only when at least one supplier or category import returned true.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.KlarPris.ApiClient;
using ZalsaLio.ExternalSync.KlarPris.ApiClient.Import;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.KlarPris.Imports.CustomerWholesalers
{
    public class ImportCustomerWholesalers : BaseExternalSync
    {
        private readonly IKlarPrisApi _klarPrisApiClient;
        private readonly ImportWholesalersConfig _config;
        private readonly ILogger<ImportCustomerWholesalers> _logger;
        private readonly IMelroroArticleService _articleService;

        public ImportCustomerWholesalers(IKlarPrisApi klarPrisApi, ILogger<ImportCustomerWholesalers> logger, ImportWholesalersConfig config, IMelroroArticleService articleService)
        {
            _klarPrisApiClient = klarPrisApi;
            _config = config;
            _articleService = articleService;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("Start import KlarPris suppliers");
            var suppliersList = new List<string>();
            var categoriesList = new List<string>();
            // The base URL and credentials come from the sync configuration's parameters. Endpoint
            // checks them only when the client reads the URI.
            var endpoint = new Endpoint(_config.KlarPrisBaseUrl, Paths.GETWHOLESALERS,_config.KlarPrisKey,_config.KlarPrisToken);
            // GetAwaiter().GetResult() blocks the calling thread and rethrows KlarPrisApiException
            // or ConfigurationErrorsException directly rather than wrapped in AggregateException.
            var wholesalers = _klarPrisApiClient.GetCustomerWholesalers(endpoint).GetAwaiter().GetResult().ToList();
            bool refresh = false;

            if (!wholesalers.Any())
            {
                return NoChanges();
            }

            var suppliersName = wholesalers.Select(x => x.Name);
            _logger.LogInformation($"Received suppliers {string.Join(",", suppliersName.ToArray())}");
            foreach (var wholeSaler in wholesalers)
            {
                // The supplier and category imports run independently for each wholesaler. A true
                // result adds the name to the matching list, which is logged below and turns on
                // refresh.
                if (_articleService.ImportArticleSupplierBySupplierIdentification(wholeSaler.Id, wholeSaler.Name))
                    suppliersList.Add(wholeSaler.Name);

                if (_articleService.ImportArticleCategoryBySupplierIdentification(wholeSaler.Id, wholeSaler.Name))
                    categoriesList.Add(wholeSaler.Name);
            }
            
            // Refresh stays false when every import call returned false. When either list has
            // entries, both lists are logged, even if one of them is empty.
            if (categoriesList.Any() || suppliersList.Any())
            {
                refresh = true;
                var imports = string.Join(",", suppliersList.ToArray());
                _logger.LogInformation($"Suppliers imported:{imports}");
                var categories = string.Join(",", categoriesList.ToArray());
                _logger.LogInformation($"Categories imported:{categories}");
            }
            return Completed(refresh);
        }
    }
}
