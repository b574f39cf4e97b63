using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    /// <summary>
    /// Builds the status export for sync configs of resource type 346. It needs only the Pythagoras
    /// key and URL, not a Melroro client.
    /// </summary>
    public class ExportWorkorderStatusFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;

        public ExportWorkorderStatusFactory(IWorkorderService workorderService)
        {
            _workorderService = workorderService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportPythagorasWorkorder;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportWorkorderConfig(syncConfig);
            var pythagorasApi = new PythagorasApi(config.ApiKey, config.BaseUrl);

            return new ExportWorkroderStatus(_workorderService, pythagorasApi, config);
        }
    }
}
