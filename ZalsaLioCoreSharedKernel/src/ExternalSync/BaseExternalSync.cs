using System;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Base of every sync job: Run does the work and reports through one of the result helpers.
    /// </summary>
    public abstract class BaseExternalSync : IExternalSync
    {
        public abstract IExternalSyncResult Run();

        protected IExternalSyncResult NoChanges() => Completed(false);

        protected IExternalSyncResult CompletedWithChanges(Action<ExternalSyncResultBuilder> options = null) => Completed(true, options);

        protected IExternalSyncResult Completed(bool importedData, Action<ExternalSyncResultBuilder> options = null)
        {
            var builder = new ExternalSyncResultBuilder().Changes(importedData);
            options?.Invoke(builder);
            return builder.Build();
        }

        /// <summary>
        /// No changes; the text is written to the config's error.
        /// </summary>
        protected IExternalSyncResult Error(string error) => Completed(false, x => x.ReportError(error));
    }
}
