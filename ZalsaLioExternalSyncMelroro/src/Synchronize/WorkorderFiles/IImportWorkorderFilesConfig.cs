/*
 * Settings for a work-order file sync job. It holds two separate credential sets, external and
 * internal, each shaped like the arguments of IValbeTraRepositoryFactory.Create.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderFiles
{
    public interface IImportWorkorderFilesConfig : IExternalSyncConfig
    {
        string ExternalApi { get; }
        string ExternalUsername { get; }
        string ExternalPassword { get; }
        string ExternalMelroroSystemName { get; }

        string InternalApi { get; }
        string InternalUsername { get; }
        string InternalPassword { get; }
        /// <summary>
        /// Exclusion patterns are kept per side, one list for external files and one for internal.
        /// </summary>
        IEnumerable<string> ExcludeExternalFilePatterns { get; }
        IEnumerable<string> ExcludeInternalFilePatterns { get; }
    }
}
