/*
 * Request body that TimeReport.CreateVehicleVoucher passes through unchanged; all four integer
 * fields travel as the caller set them.
 */
namespace Melroro.ApiClient.Api.Entities.TimeReport;

public class CreateImportedVoucherCommand
{
    public int CompanyId { get; set; }
    public int ExternalSyncId { get; set; }
    public int TimeReportId { get; set; }
    public int VoucherType { get; set; }
}
