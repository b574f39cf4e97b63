/*
 * Contract for an export step that turns one sync model into a result.
 */
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export;

public interface IVismaEEkonomiExportProvider
{
    IExternalSyncExportResult Execute(IExternalSyncModelResult model);
}
