/*
 * Chooses the sync implementation for a resource type by asking the registered factories in order;
 * the first whose AppliesTo returns true creates it with the stored dsn and config.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices;
using ZalsaLio.ExternalSync.Also.Interfaces;
using System.Linq;


namespace ZalsaLio.ExternalSync.Also
{
    public class SyncStrategy : ISyncStrategy
    {
        private readonly ISyncFactory[] _syncFactories;
        private readonly string _dsn;
        private readonly ExternalSyncConfig _syncConfig;

        public SyncStrategy(string dsn, ExternalSyncConfig syncConfig)
        {
            // ImporterFactory is the only factory registered, so a new resource type needs its
            // factory added to this array.
            _syncFactories = new ISyncFactory[]
            {
                new ImporterFactory()
            };
            _dsn = dsn;
            _syncConfig = syncConfig;
        }

        public ISync Create(ResourceType resourceType)
        {
            var syncFactory = _syncFactories.FirstOrDefault(x => x.AppliesTo(resourceType));
            // Returns null when no factory matches.
            return syncFactory?.Create(_dsn, _syncConfig);
        }
    }
}
