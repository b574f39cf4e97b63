/*
 * A sync provider exposes a single Run that performs the whole sync.
 */
namespace ZalsaLio.ExternalSync.EmailSender.Interfaces;

public interface ISyncProvider
{
    void Run();
}
