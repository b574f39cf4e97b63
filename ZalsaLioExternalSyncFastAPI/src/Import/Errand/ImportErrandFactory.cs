/*
 * Builds the errand import job for configs whose resource type is ImportFastApiErrand. Create
 * wraps the raw config, builds a FastAPI client from the username and password and a ValbeTra
 * client with API-key authentication, then passes both clients and the config to ImportErrand.
 */
using System.Net.Http;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Errand
{
    public class ImportErrandFactory : IExternalSyncFactory
    {
        private readonly IValbeTraClientFactory _valbeTraClientFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        
        public ImportErrandFactory(IValbeTraClientFactory valbeTraClientFactory, IHttpClientFactory httpClientFactory)
        {
            _valbeTraClientFactory = valbeTraClientFactory;
            _httpClientFactory = httpClientFactory;
        }
        
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // ResourceType is held as an int, so the enum is cast before comparing.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportFastApiErrand;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportErrandConfig(syncConfig);
            
            // The URIs are parsed here, so a malformed Parameter1 or Parameter4 makes Create throw
            // before the job can run.
            var fastApiClient = FastApiClient.Create(_httpClientFactory, config.FastApiBaseUri, config.FastApiUsername, config.FastApiPassword);
            var valbeTraClient = _valbeTraClientFactory.Create(config.ValbeTraBaseUrl, new ApiKeyAuthentication(config.ValbeTraKey));
            
            return new ImportErrand(fastApiClient, valbeTraClient, config);
        }
    }
}
