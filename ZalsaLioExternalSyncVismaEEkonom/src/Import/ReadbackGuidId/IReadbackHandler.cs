using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId;

/// <summary>
/// Runs the pending read-backs of one config (the shared read-back handler contract under this part's name).
/// </summary>
public interface IReadbackHandler : IExternalSyncReadbackIdHandler
{
}
