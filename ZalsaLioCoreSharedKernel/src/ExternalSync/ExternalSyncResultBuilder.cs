/*
 * Fluent builder around a single ExternalSyncResult created in the constructor. Each setter
 * mutates that result and returns the builder so calls can chain. Changes and Build are internal,
 * so callers outside the assembly can only set the sync key, the run-start timing flag and the
 * error text.
 */
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public class ExternalSyncResultBuilder
    {
        private readonly ExternalSyncResult _externalSyncResult;

        public ExternalSyncResultBuilder()
        {
            _externalSyncResult = new ExternalSyncResult();
        }
        
        internal ExternalSyncResultBuilder Changes(bool changes)
        {
            _externalSyncResult.Changes = changes;
            return this;
        }

        public ExternalSyncResultBuilder SyncKey(string syncKey)
        {
            _externalSyncResult.SyncKey = syncKey;
            return this;
        }
        
        public ExternalSyncResultBuilder SyncTimeFromRunStart()
        {
            _externalSyncResult.SyncTimeFromRunStart = true;
            return this;
        }
        
        public ExternalSyncResultBuilder ReportError(string reporterror)
        {
            _externalSyncResult.ReportError = reporterror;
            return this;
        }

        internal IExternalSyncResult Build()
        {
            // Returns the same instance, not a copy. Setters called after Build still change the
            // result that was already returned.
            return _externalSyncResult;
        }
    }
}
