using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Services.ExternalSync
{
    /// <summary>
    /// Selects the pending syncs of one company and of the given object types.
    /// </summary>
    public interface IExternalSyncModel
    {
        int CompanyId { get; }
        IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes { get; }
    }
}
