/*
 * Registers Visma.net exports by passing the sync service, logger and injected exports to the base
 * factory, and marks this factory with the VismaNetExport sync type.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;

namespace ZalsaLio.ExternalSync.VismaNet.Export
{
    public class ExportsFactory : BaseExternalSyncFactory
    {
        /// <summary>
        /// All three arguments go to the base constructor unchanged, and the logger's category is
        /// ExportHandler.
        /// </summary>
        public ExportsFactory(IExternalSyncService externalSyncService, ILogger<ExportHandler> logger, IExport[] exports) : base(externalSyncService, logger, exports)
        {
        }

        /// <summary>
        /// Binds this factory to VismaNetExport configs, the same type CreateSupplierExport
        /// reports.
        /// </summary>
        protected override int ExternalSyncType => (int) ZalsaLio.Core.Types.Enums.ExternalSyncType.VismaNetExport;
    }
}
