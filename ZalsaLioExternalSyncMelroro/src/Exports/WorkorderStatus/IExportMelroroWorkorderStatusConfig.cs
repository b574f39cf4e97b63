using ZalsaLio.Core.SharedKernel.ExternalSync;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    /// <summary>
    /// Settings for one status-export job. Api, Username and Password are the three arguments
    /// IValbeTraRepositoryFactory.Create takes.
    /// </summary>
    public interface IExportMelroroWorkorderStatusConfig : IExternalSyncConfig
    {
        string Api { get; }
        string Username { get; }
        string Password { get; }
        string ExternalMelroroSystemName { get; }

        IEnumerable<DynamicQuery> Queries { get;  }
    }
}
