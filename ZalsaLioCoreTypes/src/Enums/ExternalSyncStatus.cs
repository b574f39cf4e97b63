namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncStatus
    {
        Inactive = 0,
        Active = 1,
        Resync = 2,
        ManualSync = Resync, // ZalsaLioExternalSyncBL reads it as a resync
        ReportedToNext = Resync, // ZalsaLioExternalSyncEstatelogs restarts from Created on it
    }
}
