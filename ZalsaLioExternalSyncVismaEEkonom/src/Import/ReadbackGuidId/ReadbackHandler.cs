/*
 * Binds the shared BaseReadbackIdHandler to this integration's IReadbackStrategy. All the behavior
 * lives in the base class, and the constructor only forwards the sync service, the strategy and
 * the logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;


namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId
{
    public class ReadbackHandler : BaseReadbackIdHandler<IReadbackStrategy>, IReadbackHandler
    {
        public ReadbackHandler(IExternalSyncService externalSyncService, IReadbackStrategy externalSyncExportStrategy, ILogger<ReadbackHandler> logger)
            : base(externalSyncService, externalSyncExportStrategy, logger)
        {

        }
    }
}
