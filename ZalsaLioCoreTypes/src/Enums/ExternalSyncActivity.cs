/*
 * Two states; Inactive and Active are aliases of Idle and Working.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncActivity
    {
        Idle = 0,
        Working = 1,
        Inactive = Idle,
        Active = Working,
    }
}
