/*
 * Contract for a sync job that does all of its work synchronously in Run.
 */
namespace ZalsaLio.ExternalSync.Postmark.Interfaces
{
    public interface ISync
    {
        void Run();
    }
}
