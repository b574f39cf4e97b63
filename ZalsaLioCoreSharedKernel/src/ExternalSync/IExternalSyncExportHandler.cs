/*
 * Handler contract whose Execute takes a sync config and returns nothing.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public interface IExternalSyncExportHandler
    {
        void Execute(ExternalSyncConfig config);
    }
}
