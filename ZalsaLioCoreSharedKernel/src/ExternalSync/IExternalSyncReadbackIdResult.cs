/*
 * Result type that carries a single read-only boolean, Completed.
 */
namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncReadbackIdResult
    {
        bool Completed { get; }
    }
}
