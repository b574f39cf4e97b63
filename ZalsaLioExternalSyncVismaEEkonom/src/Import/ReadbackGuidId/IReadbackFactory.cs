/*
 * Contract for factories that say which readbacks they handle and build a provider from a readback
 * config.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId;

public interface IReadbackFactory
{
    bool AppliesTo(ExternalSyncReadBack readback);
    IReadbackProvider Create(ReadbackConfig config);
}
