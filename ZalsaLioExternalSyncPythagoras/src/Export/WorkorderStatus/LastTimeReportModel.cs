/*
 * Wraps a workorder id as the argument GetDescription hands to the workorder service to fetch that
 * workorder's last time report.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    public class LastTimeReportModel : ILastTimeReportModel
    {
        public LastTimeReportModel(int workorderId)
        {
            WorkorderId = workorderId;
        }

        public int WorkorderId { get; }
    }
}
