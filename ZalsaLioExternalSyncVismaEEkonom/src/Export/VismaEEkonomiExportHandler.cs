/*
 * Binds the shared export handler base class to the export strategy, so the handler can be
 * resolved through IVismaEEkonomiExportHandler; the constructor only forwards its dependencies to
 * BaseExternalSyncExportHandler.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export
{
    public class VismaEEkonomiExportHandler : BaseExternalSyncExportHandler<IVismaEEkonomiExportStrategy>, IVismaEEkonomiExportHandler
    {
        public VismaEEkonomiExportHandler(IExternalSyncService externalSyncService, IVismaEEkonomiExportStrategy externalSyncExportStrategy, ILogger<IVismaEEkonomiExportStrategy> logger) : base(externalSyncService, externalSyncExportStrategy, logger)
        {
        }
    }
}
