/*
 * Entry point that builds a SyncStrategy for a config and runs the sync chosen by the config's
 * resource type.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also
{
    public class SyncHandler
    {
        public const string SYNC_STSTEM_NAME = "Also";
        private readonly ISyncStrategy _syncStrategy;

        public SyncHandler(string dsn, ExternalSyncConfig syncConfig)
        {
            _syncStrategy = new SyncStrategy(dsn, syncConfig);
        }

        public void Run(ResourceType resourceType)
        {
            var sync = _syncStrategy.Create(resourceType);
            // Resource types no factory handles give null, and then nothing runs.
            sync?.Run();
        }

        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            var handler = new SyncHandler(dsn, syncConfig);
            // The stored integer is cast to the enum without any range check.
            handler.Run((ResourceType)syncConfig.int_resourcetype);
        }
    }
}
