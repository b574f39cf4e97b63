/*
 * Creates a sync from a connection string and config, and reports which resource types it handles.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface ISyncFactory
    {
        ISync Create(string dsn, ExternalSyncConfig syncConfig);
        bool AppliesTo(ResourceType resourceType);
    }
}
