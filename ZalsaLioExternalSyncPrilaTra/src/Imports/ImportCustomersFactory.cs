/*
 * Creates customer-import syncs for configs whose resource type is PrilaTraImportCustomer.
 * AppliesTo selects the config, and Create wraps it in ImportCustomersConfig, gives a fresh
 * HttpClient and that config to a PrilaTraApiClient, and hands the client with the shared logger
 * and importer to a new ImportCustomersSync.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.PrilaTra.Imports
{
    public class ImportCustomersFactory : IExternalSyncFactory
    {
        private readonly ILogger<ImportCustomersSync> _logger;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ICustomerImporter _importer;

        public ImportCustomersFactory(ILogger<ImportCustomersSync> logger, IHttpClientFactory httpClientFactory, ICustomerImporter importer)
        {
            _logger = logger;
            _httpClientFactory = httpClientFactory;
            _importer = importer;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.PrilaTraImportCustomer;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomersConfig(syncConfig);
            // Each Create asks the factory for its own HttpClient, so headers set during
            // authentication stay with this sync's client.
            var api = new PrilaTraApiClient(_httpClientFactory.CreateClient(), config);
            return new ImportCustomersSync(_logger, config, api, _importer);
        }
    }
}
