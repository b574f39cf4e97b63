namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Inactive = 0, so an unset sync status means Inactive.
/// </summary>
public enum SyncStatus
{
	Inactive = 0,
	Active = 1,
	Resync = 2,
	Genomfört = Resync, // each caller reads it as a resync
	Full_Provisioning = Resync,
	Initial_Sync = Resync,
}
