/*
 * Builds the order import job for configs whose resource type is ImportFastApiOrder. It wraps the
 * raw config, creates a FastAPI client from the username and password and a ValbeTra client with
 * API-key authentication, and passes both with the config to ImportOrder.
 */
using System.Net.Http;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Order
{
    public class ImportOrderFactory : IExternalSyncFactory
    {
        private readonly IValbeTraClientFactory _valbeTraClientFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        
        public ImportOrderFactory(IValbeTraClientFactory valbeTraClientFactory, IHttpClientFactory httpClientFactory)
        {
            _valbeTraClientFactory = valbeTraClientFactory;
            _httpClientFactory = httpClientFactory;
        }
        
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is an int, so the enum is cast before comparing.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportFastApiOrder;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportOrderConfig(syncConfig);
            
            // The URIs are parsed here, so a malformed Parameter1 or Parameter4 makes Create throw
            // before the job can run.
            var fastApiClient = FastApiClient.Create(_httpClientFactory, config.FastApiBaseUri, config.FastApiUsername, config.FastApiPassword);
            var valbeTraClient = _valbeTraClientFactory.Create(config.ValbeTraBaseUrl, new ApiKeyAuthentication(config.ValbeTraKey));
            
            return new ImportOrder(fastApiClient, valbeTraClient, config);
        }
    }
}
