/*
 * Contract for one export: it reports its object type, answers AppliesTo for either a config or a
 * model result, and Execute takes both to return an export result.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExport
    {
        ExternalSyncObjectType ExternalSyncObjectType { get; }

        bool AppliesTo(ExternalSyncConfig config);
        bool AppliesTo(IExternalSyncModelResult model);
        IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync);
    }

}
