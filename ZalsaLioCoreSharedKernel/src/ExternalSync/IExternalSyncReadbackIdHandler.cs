/*
 * Handler whose Execute takes a sync config and returns a boolean outcome.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncReadbackIdHandler
    {
        bool Execute(ExternalSyncConfig config);
    }
}
