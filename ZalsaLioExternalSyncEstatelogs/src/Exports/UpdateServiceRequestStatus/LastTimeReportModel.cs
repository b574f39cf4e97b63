/*
 * Names the workorder whose last time report is requested; it carries only the workorder id.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class LastTimeReportModel : ILastTimeReportModel
    {
        public int WorkorderId { get; }

        public LastTimeReportModel(int workorderId) =>
            WorkorderId = workorderId;
    }
}
