/*
 * Builds the IFS customer sync for configuration rows of the IfsImportCustomer resource type.
 * Create decodes the row, which throws on missing or malformed settings. It then wires a token
 * authenticator over its own HTTP client, and a main API client that sends requests with it. Both
 * clients come from the injected factory.
 */
using System.Net.Http;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Ifs.ApiClients;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Auth;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main;

namespace ZalsaLio.ExternalSync.Ifs.Import
{
    public class IfsCustomerFactory : IExternalSyncFactory
    {
        private readonly ILogger<IfsCustomerSync> _logger;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ICustomerImporter _importer;

        public IfsCustomerFactory(ILogger<IfsCustomerSync> logger, IHttpClientFactory httpClientFactory, ICustomerImporter importer)
        {
            _logger = logger;
            _httpClientFactory = httpClientFactory;
            _importer = importer;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Rows are selected by resource type alone; their other fields are only checked when
            // Create decodes them.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.IfsImportCustomer;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = IfsCustomerConfig.Create(syncConfig);
            // The authenticator caches its token, so one token serves all requests of this sync
            // until it nears expiry.
            IfsApiAuthentication authentication = new IfsApiAuthentication(new IfsAuthenticationApiClient(_httpClientFactory.CreateClient(), config.AuthUrl), config);
            var api = new IfsMainApiClient(_httpClientFactory.CreateClient(), config.BaseUrl, authentication);
            return new IfsCustomerSync(_logger, config, api, _importer);
        }
    }
}
