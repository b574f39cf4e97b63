/*
 * Builds order-export syncs: AppliesTo accepts configs whose ResourceType equals
 * ExportFastApiOrder, and Create wraps the config, builds a FastAPI client from its URI and
 * credentials, and passes both with the shared workorder service to ExportOrder.
 */
using System.Net.Http;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.FastAPI.Export.Order;

public class ExportOrderFactory : IExternalSyncFactory
{
    private readonly IHttpClientFactory _httpClientFactory;
    private readonly IWorkorderService _workorderService;

    public ExportOrderFactory(IHttpClientFactory httpClientFactory, IWorkorderService workorderService)
    {
        _httpClientFactory = httpClientFactory;
        _workorderService = workorderService;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportFastApiOrder;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ExportOrderConfig(syncConfig);
        // FastApiBaseUri is parsed here, so a Parameter1 that is not a valid absolute URI throws
        // during Create rather than during Run.
        return new ExportOrder(FastApiClient.Create(_httpClientFactory, config.FastApiBaseUri, config.FastApiUsername, config.FastApiPassword), config, _workorderService);
    }
}
