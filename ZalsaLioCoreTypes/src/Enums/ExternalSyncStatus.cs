namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncStatus
    {
        Inactive = 0,
        Active = 1,
        Resync = 2,
        ManualSync = Resync, // 016 reads it as a resync
        ReportedToNext = Resync, // 068 restarts from Created on it
    }
}
