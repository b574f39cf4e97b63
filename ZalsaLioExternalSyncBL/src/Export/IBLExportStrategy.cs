using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Export
{
    /// <summary>
    /// The BL exports behind BLExportHandler.
    /// </summary>
    public interface IBLExportStrategy : IExternalSyncExportStrategy
    {
    }
}
