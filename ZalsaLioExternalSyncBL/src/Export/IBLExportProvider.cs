/*
 * Runs one export synchronously, turning a sync model into an export result.
 */
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Export
{
    public interface IBLExportProvider
    {
        IExternalSyncExportResult Execute(IExternalSyncModelResult model);
    }
}
