using System.Collections.Generic;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// The exports behind a BaseExternalSyncExportHandler: the object types they take, and Execute
    /// for one row (null when none applies).
    /// </summary>
    public interface IExternalSyncExportStrategy
    {
        IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes { get; }
        IExternalSyncExportResult Execute(ExternalSyncConfig syncConfig, IExternalSyncModelResult model);
    }
}
