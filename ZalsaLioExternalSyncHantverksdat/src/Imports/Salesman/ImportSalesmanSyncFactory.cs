/*
 * Builds the salesman sync for configs whose ResourceType is Salesman_Import_Hantverksdata. Create
 * authenticates at AuthUrl with the configured user name and password right away, before Run is
 * ever called, so an authentication failure ends Create itself. The resulting token is fixed into
 * the API client for BaseUrl. This factory never switches subdivision.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Salesman
{
    public class ImportSalesmanSyncFactory : IExternalSyncFactory
    {
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly ILogger<HantverksdataAuthApi> _tokenlogger;

        public ImportSalesmanSyncFactory(
            ISalesmanImportService salesmanImportService, 
            IAccessService accessService, 
            ILogger<HantverksdataAuthApi> tokenlogger)
        {
            _salesmanImportService = salesmanImportService;
            _accessService = accessService;
            _tokenlogger = tokenlogger;
        }

        /// <summary>
        /// The sync host can use this check to pick this factory for a given config.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ESyncRessourceType.Salesman_Import_Hantverksdata;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportSalesmanSyncConfig(syncConfig);
           
            var authApi = new HantverksdataAuthApi(config.AuthUrl);
            // A token is fetched on every Create call and is not refreshed afterwards.
            var authenticateUser = authApi.Authenticate(config.UserName, config.Password);

            return new ImportSalesmanSync(new HantverksdataApiClient(config.BaseUrl, authenticateUser.Token), _salesmanImportService, _accessService, config);
        }
    }
}
