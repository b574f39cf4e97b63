namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// int_status of external_sync_config; values as ExternalSyncStatus in ZalsaLio.Core.Types.
    /// </summary>
    public enum Status
    {
        ACTIVE = 1,
    }
}
