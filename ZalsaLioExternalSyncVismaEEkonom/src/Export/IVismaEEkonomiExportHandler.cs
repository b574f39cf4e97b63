using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export;

/// <summary>
/// Runs the pending exports of one config (the shared export handler contract under this part's name).
/// </summary>
public interface IVismaEEkonomiExportHandler : IExternalSyncExportHandler
{
}
