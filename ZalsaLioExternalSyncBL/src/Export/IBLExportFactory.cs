/*
 * Export factory contract: AppliesTo tests a sync model, and Create builds an IBLExportProvider
 * from an export config.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public interface IBLExportFactory
    {
        bool AppliesTo(IExternalSyncModelResult model);
        IBLExportProvider Create(ExportSyncConfig config);

        ExternalSyncObjectType ExternalSyncObjectType { get; }
    }
}
