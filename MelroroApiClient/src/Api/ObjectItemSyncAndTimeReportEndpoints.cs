/*
 * Declares three endpoint contracts that IValbeTraClient exposes as properties. Sync and
 * TimeReport implement two of them. GenerateLogsForItems takes a sequence of object item ids and a
 * regenerate flag that defaults to false.
 */
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api;

public interface IObjectItemEndpoints
{
    Task<ApiResponse<GenerateLogsForItemsResponse>> GenerateLogsForItems(IEnumerable<int> objectItemIds, bool regenerate = false);
}

public interface ISyncEndpoints
{
    Task<ApiResponse<InvokeSyncResponse>> InvokeSync(int id);
}

public interface ITimeReportEndpoints
{
    Task<ApiResponse<VehicleVoucherResponse>> CreateVehicleVoucher(Entities.TimeReport.CreateImportedVoucherCommand command);
}
