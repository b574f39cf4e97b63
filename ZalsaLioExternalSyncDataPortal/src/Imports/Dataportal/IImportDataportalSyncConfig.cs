/*
 * Declares the settings a Dataportal import reads from an external sync config: source URL, file
 * name, identity column details and mapped fields.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public interface IImportDataportalSyncConfig : ZalsaLio.Core.SharedKernel.ExternalSync.IExternalSyncConfig
    {
        string IdentityColumn { get; }
        string IdentityColumnName { get; }
        string IdentityValue { get; }
        string Url { get; }
        string FileNameWithoutExtension { get; }
        IEnumerable<string> MappingFields { get; }
    }
}
