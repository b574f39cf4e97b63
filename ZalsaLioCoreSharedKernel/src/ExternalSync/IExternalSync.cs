/*
 * A sync job exposes one parameterless Run call that returns its result.
 */
namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSync
    {
        IExternalSyncResult Run();
    }
}
