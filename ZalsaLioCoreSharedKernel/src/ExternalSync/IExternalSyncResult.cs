/*
 * Read-only result of a sync run: a change flag, a key, error text and a timing flag.
 */
namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncResult
    {
        bool Changes { get; }
        string SyncKey { get; }
        string ReportError { get; }
        bool SyncTimeFromRunStart { get; }
    }
}
