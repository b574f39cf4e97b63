/*
 * Registers the injected export handlers with the shared sync factory base and tags them with the
 * BusinessCentral2 sync type, passed as its integer value.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export;

public class ExportsFactory : BaseExternalSyncFactory
{
    public ExportsFactory(
        IExternalSyncService externalSyncService,
        ILogger<ExportHandler> logger,
        IExport[] exports
    )
        : base(externalSyncService, logger, exports) { }

    protected override int ExternalSyncType => (int)ExternalSyncTypes.BusinessCentral2;
}
