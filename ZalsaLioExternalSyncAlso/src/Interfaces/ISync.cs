/*
 * Represents a runnable sync job with a single parameterless Run method.
 */
namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface ISync
    {
        void Run();
    }
}
