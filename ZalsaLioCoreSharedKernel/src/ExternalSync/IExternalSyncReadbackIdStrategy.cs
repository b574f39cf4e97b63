/*
 * Strategy that takes a sync config and a readback model and returns an
 * IExternalSyncReadbackIdResult.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncReadbackIdStrategy
    {
        IExternalSyncReadbackIdResult Execute(ExternalSyncConfig externalSyncConfig, ExternalSyncReadBack model);
    }
}
