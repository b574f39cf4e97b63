/*
 * A settable holder for a sync run's outcome: whether data changed, a sync key, an error to report
 * and the SyncTimeFromRunStart flag.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.Core.Services.ExternalSync
{
    public class ExternalSyncResult : IExternalSyncResult
    {
        public bool Changes { get; set; }
        public string SyncKey { get; set; }
        public string ReportError { get; set; }
        public bool SyncTimeFromRunStart { get; set; }
    }
}
