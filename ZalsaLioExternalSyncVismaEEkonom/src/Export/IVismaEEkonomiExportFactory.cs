/*
 * Contract for factories that report which sync models they handle and build an export provider
 * from a sync config.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export;

public interface IVismaEEkonomiExportFactory
{
    ExternalSyncObjectType ExternalSyncObjectType { get; }

    bool AppliesTo(IExternalSyncModelResult model);
    IVismaEEkonomiExportProvider Create(ExportSyncConfig config);
}
