/*
 * Builds the order-import sync for configurations whose resource type matches one fixed value.
 * Create reads typed settings from the generic config and builds three clients from them: a
 * FastAPI client over the injected HTTP client factory, a ValbeTra client authenticated by API
 * key, and a SyrerioDbAccess client that makes its own connection. All three clients and the
 * config are then handed to ImportSyrerioOrder.
 */
using System.Net.Http;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Authentication;
using ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess;

namespace ZalsaLio.ExternalSync.FastAPI.Import.SyrerioOrder
{
    public class ImportSyrerioOrderFactory : IExternalSyncFactory
    {
        /// <summary>
        /// AppliesTo accepts a config only when its resource type equals exactly this value.
        /// </summary>
        private const int SyrerioOrderResourceType = 361;
        
        private readonly IValbeTraClientFactory _valbeTraClientFactory;
        private readonly IHttpClientFactory _httpClientFactory;

        public ImportSyrerioOrderFactory(IValbeTraClientFactory valbeTraClientFactory, IHttpClientFactory httpClientFactory)
        {
            _valbeTraClientFactory = valbeTraClientFactory;
            _httpClientFactory = httpClientFactory;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) =>
            externalSyncConfig.ResourceType == SyrerioOrderResourceType;

        /// <summary>
        /// Each call builds new client objects from that call's config; only the two injected
        /// factories are reused across calls.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportSyrerioOrderConfig(syncConfig);
            
            var fastApiClient = FastApiClient.Create(
                _httpClientFactory, 
                config.FastApiBaseUri, 
                config.FastApiUsername, 
                config.FastApiPassword);
            
            var valbeTraClient = _valbeTraClientFactory.Create(
                config.ValbeTraBaseUrl,
                new ApiKeyAuthentication(config.ValbeTraKey));
            
            var syrerioDbAccessApiClient = new SyrerioDbAccessApiClient(
                config.SyrerioDbAccessBaseUrl, 
                config.SyrerioDbAccessUsername,
                config.SyrerioDbAccessPassword,
                config.SyrerioDbAccessSystemName);
            
            return new ImportSyrerioOrder(fastApiClient, valbeTraClient, syrerioDbAccessApiClient, config);
        }
    }
}
