/*
 * Entry point for a sync run: the static Run wires a SyncStrategy holding the email sender
 * factory, then asks it for a provider matching the config's resource type and runs it.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.EmailSender.SyncProviders;

namespace ZalsaLio.ExternalSync.EmailSender;

public class SyncHandler
{
    private readonly SyncStrategy _syncStrategy;

    public SyncHandler(SyncStrategy syncStrategy)
    {
        _syncStrategy = syncStrategy;
    }

    public void Run(ResourceType resourceType)
    {
        // When no factory applies, Create returns null and nothing runs.
        _syncStrategy.Create(resourceType)?.Run();
    }

    public static void Run(string dsn, ExternalSyncConfig syncConfig)
    {
        var handler = new SyncHandler(new SyncStrategy(
            dsn,
            syncConfig,
            new EmailSenderFactory()
        ));

        handler.Run((ResourceType)syncConfig.int_resourcetype!);
    }
}
