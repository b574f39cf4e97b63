/*
 * Pushes workorder status changes back to FastAPI orders. Run asks the workorder service for the
 * external workorder updates chosen by the config, then handles each one in turn, blocking on its
 * async work. Each handler fetches the FastAPI order by the workorder's external reference,
 * changes that order object and sends it back with Update, so the fetch must come before the
 * change.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;

namespace ZalsaLio.ExternalSync.FastAPI.Export.Order;

public class ExportOrder : BaseExternalSync
{
    private readonly IFastApiClient _fastApiClient;
    private readonly ExportOrderConfig _config;
    private readonly IWorkorderService _workorderService;

    public ExportOrder(IFastApiClient fastApiClient, ExportOrderConfig config, IWorkorderService workorderService)
    {
        _fastApiClient = fastApiClient;
        _config = config;
        _workorderService = workorderService;
    }
    
    /// <summary>
    /// Returns NoChanges when the query yields nothing, otherwise Completed with whether any
    /// workorder had a handled status. An exception from the service or client leaves Run, and
    /// later workorders are not processed.
    /// </summary>
    public override IExternalSyncResult Run()
    {
        var workorders = _workorderService.GetExternalWorkorderUpdates(new ExternalWorkorderUpdatesModel(_config));
        if (!workorders.Any())
        {
            return NoChanges();
        }

        var IsUpdate = false;
        foreach (var workorder in workorders)
        {
            // ProcessWorkorder sits left of the || so it runs for every workorder; with IsUpdate
            // first, short-circuiting would skip all work after the first true.
            IsUpdate = ProcessWorkorder(workorder).GetAwaiter().GetResult() || IsUpdate;
        }
        
        return Completed(IsUpdate);
    }
    
    /// <summary>
    /// Only Completed, Canceled and Ongoing reach FastAPI; any other status returns false and makes
    /// no call.
    /// </summary>
    private async Task<bool> ProcessWorkorder(IExternalWorkorderUpdatesModelResult workorder)
    {
        switch (workorder.Status)
        {
            case WorkorderStatus.Completed:
                await CompleteOrder(workorder);
                return true;
            case WorkorderStatus.Canceled:
                await CancelOrder(workorder);
                return true;
            case WorkorderStatus.Ongoing:
                await OngoingOrder(workorder);
                return true;
        }

        return false;
    }
    
    private async Task OngoingOrder(IExternalWorkorderUpdatesModelResult workorder)
    {
        var fi2Order = await _fastApiClient.GetOrderAsync(workorder.ExternalReference);
        fi2Order.Ongoing();
        await _fastApiClient.Update(fi2Order);
    }

    private async Task CompleteOrder(IExternalWorkorderUpdatesModelResult workorder)
    {
        // The last time report's description is set on the order before it is marked complete, so
        // both go out in the same Update.
        var timeReport = _workorderService.GetLastTimeReport(new LastTimeReportModel(workorder.WorkorderId));
        var fi2Order = await _fastApiClient.GetOrderAsync(workorder.ExternalReference);
        fi2Order.SetDescription(timeReport.Description);
        fi2Order.Complete();
        await _fastApiClient.Update(fi2Order);
    }

    private async Task CancelOrder(IExternalWorkorderUpdatesModelResult workorder)
    {
        var fi2Order = await _fastApiClient.GetOrderAsync(workorder.ExternalReference);
        fi2Order.Canceled();
        await _fastApiClient.Update(fi2Order);
    }
}

internal class LastTimeReportModel : ILastTimeReportModel
{
    public int WorkorderId { get; }

    public LastTimeReportModel(int workorderId)
    {
        WorkorderId = workorderId;
    }
}
