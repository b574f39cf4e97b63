/*
 * Binds the shared BaseExternalSyncExportHandler to IBLExportStrategy, so the base class, given
 * the sync service and logger, runs exports through the injected strategy. No behaviour is added
 * here.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public interface IBLExportHandler : IExternalSyncExportHandler
    { 
    }

    public class BLExportHandler : BaseExternalSyncExportHandler<IBLExportStrategy>, IBLExportHandler
    {
        public BLExportHandler(IExternalSyncService externalSyncService, IBLExportStrategy externalSyncExportStrategy, ILogger<IBLExportStrategy> logger) : base(externalSyncService, externalSyncExportStrategy, logger)
        {
        }
    }
}
