/*
 * Contract for a step that turns one readback into an id result.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId;

public interface IReadbackProvider
{
    IExternalSyncReadbackIdResult Execute(ExternalSyncReadBack readback);
}
