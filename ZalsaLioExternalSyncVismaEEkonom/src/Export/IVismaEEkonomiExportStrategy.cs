using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export;

/// <summary>
/// The export factories of this part behind the export handler.
/// </summary>
public interface IVismaEEkonomiExportStrategy : IExternalSyncExportStrategy
{
}
