/*
 * Sync operations numbered 0 to 2, with Insert as the default zero value.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncTask
    {
        Insert = 0,
        Update = 1,
        Delete = 2,
    }
}
