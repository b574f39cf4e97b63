/*
 * Binds the shared external sync factory to the imported-voucher revenue sync type, passing the
 * injected sync service, logger and exports to the base class.
 */
namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.CreateVoucherRevenue;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using Microsoft.Extensions.Logging;

public class SyncServiceFactory : BaseExternalSyncFactory
{
    /// <summary>
    /// Adds no logic of its own; every dependency goes straight to the base constructor.
    /// </summary>
    public SyncServiceFactory(IExternalSyncService externalSyncService, ILogger<ExportHandler> logger, IExport[] exports) : base(externalSyncService, logger, exports)
    {
    }
    
    /// <summary>
    /// VoucherRevenueExportHandler declares the same sync type, 357. Change both together.
    /// </summary>
    protected override int ExternalSyncType => (int)ZalsaLio.Core.Types.Enums.ExternalSyncType.CreateVoucherRevenueImportedVoucher;
}
