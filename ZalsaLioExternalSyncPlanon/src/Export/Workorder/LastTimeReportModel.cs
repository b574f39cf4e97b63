/*
 * Carries a single workorder id, set once at construction, as an ILastTimeReportModel argument.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Planon.Export.Workorder
{
    internal class LastTimeReportModel : ILastTimeReportModel
    {
        public LastTimeReportModel(int workorderId)
        {
            WorkorderId = workorderId;
        }
        
        public int WorkorderId { get; }
    }
}
