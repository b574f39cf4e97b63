/*
 * Chooses a sync provider by asking each factory, in the order given, whether it applies to a
 * resource type; the first match builds the provider with the stored DSN and config.
 */
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.EmailSender.Interfaces;

namespace ZalsaLio.ExternalSync.EmailSender;

public class SyncStrategy
{
    private readonly ISyncFactory[] _syncFactories;
    private readonly string _dsn;
    private readonly ExternalSyncConfig _syncConfig;

    public SyncStrategy(
        string dsn, 
        ExternalSyncConfig syncConfig,
        params ISyncFactory[] syncFactories
    )
    {
        _syncFactories = syncFactories;
        _dsn = dsn;
        _syncConfig = syncConfig;
    }

    public ISyncProvider? Create(ResourceType resourceType)
    {
        // Null when no factory applies.
        return _syncFactories.FirstOrDefault(x => x.AppliesTo(resourceType))?.Create(_dsn, _syncConfig);
    }
}
