/*
 * Builds the case-import sync for configs whose ResourceType equals ImportFastApiCase. Create
 * wraps the raw config in ImportCaseConfig and builds a FastAPI client and a ValbeTra client from
 * its values, using the two injected factories. It then passes both clients and the same config to
 * ImportCase.
 */
using System.Net.Http;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Case
{
    public class ImportCaseFactory : IExternalSyncFactory
    {
        private readonly IValbeTraClientFactory _valbeTraClientFactory;
        private readonly IHttpClientFactory _httpClientFactory;
        
        public ImportCaseFactory(IValbeTraClientFactory valbeTraClientFactory, IHttpClientFactory httpClientFactory)
        {
            _valbeTraClientFactory = valbeTraClientFactory;
            _httpClientFactory = httpClientFactory;
        }
        
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // 347 must stay distinct from 348 and 349, checked by the order and errand factories,
            // so one factory applies per config.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportFastApiCase;
        }

        /// <summary>
        /// Config and both clients are built per call, before the sync runs.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCaseConfig(syncConfig);
            
            var fastApiClient = FastApiClient.Create(_httpClientFactory, config.FastApiBaseUri, config.FastApiUsername, config.FastApiPassword);
            // The ValbeTra client authenticates with the configured key wrapped in
            // ApiKeyAuthentication, while the FastAPI client uses a username and password.
            var valbeTraClient = _valbeTraClientFactory.Create(config.ValbeTraBaseUrl, new ApiKeyAuthentication(config.ValbeTraKey));
            
            // ImportCase gets the same config object the clients were built from, so its run reads
            // the settings that produced its clients.
            return new ImportCase(fastApiClient, valbeTraClient, config);
        }
    }
}
