namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncStatus
    {
        Inactive = 0,
        Active = 1,
        Resync = 2,
    }
}
