using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId;

/// <summary>
/// The read-back factories of this part behind the read-back handler.
/// </summary>
public interface IReadbackStrategy : IExternalSyncReadbackIdStrategy
{
}
