/*
 * Forwards the caller's CreateImportedVoucherCommand, unchanged, to the create-imported-voucher
 * command path through the shared client's Post. It returns the response typed as
 * VehicleVoucherResponse, and it neither builds nor checks any field itself.
 */
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api.Entities.TimeReport;

internal class TimeReport : ITimeReportEndpoints
{
    private readonly ValbeTraClient _valbeTraClient;

    public TimeReport(ValbeTraClient valbeTraClient)
    {
        _valbeTraClient = valbeTraClient;
    }

    public async Task<ApiResponse<VehicleVoucherResponse>> CreateVehicleVoucher(CreateImportedVoucherCommand command)
    {
        return await _valbeTraClient.Post<VehicleVoucherResponse, CreateImportedVoucherCommand>(
            endpoint: "/v1/time-report/commands/create-imported-voucher",
            request: command);
    }
}
