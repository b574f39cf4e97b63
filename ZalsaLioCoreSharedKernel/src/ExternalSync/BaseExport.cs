using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// An export of one sync type (the config's ResourceType); AppliesTo(model) picks the rows it
    /// handles.
    /// </summary>
    public abstract class BaseExport : IExport
    {
        protected abstract int ExternalSyncType { get; }

        /// <summary>
        /// No export sets it: the ExportHandler reads every object type and picks by AppliesTo(model).
        /// </summary>
        public ExternalSyncObjectType ExternalSyncObjectType { get; }

        public virtual bool AppliesTo(ExternalSyncConfig config) => config.ResourceType == ExternalSyncType;

        public abstract bool AppliesTo(IExternalSyncModelResult model);

        public abstract IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync);
    }
}
