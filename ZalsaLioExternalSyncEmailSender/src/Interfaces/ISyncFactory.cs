/*
 * Contract for factories that say which resource type they serve and build its sync provider.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.EmailSender.Interfaces;

public interface ISyncFactory
{
    bool AppliesTo(ResourceType type);

    ISyncProvider Create(
        string dsn,
        ExternalSyncConfig syncConfig
    );
}
