/*
 * Strategy that builds an IExternalSync from a sync config.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncStrategy
    {
        IExternalSync Create(ExternalSyncConfig externalSyncConfig);
    }
}
