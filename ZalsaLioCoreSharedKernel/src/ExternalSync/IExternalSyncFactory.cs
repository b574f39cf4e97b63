/*
 * Factory contract in which AppliesTo tests a sync config and Create builds an IExternalSync from
 * one.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncFactory
    {
        bool AppliesTo(ExternalSyncConfig externalSyncConfig);
        IExternalSync Create(ExternalSyncConfig syncConfig);
    }
}
