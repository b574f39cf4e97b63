namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Added = 0 is what an unset import status holds.
/// </summary>
public enum SalesmanImportStatus
{
	Added = 0,
	Modified = 1,
	Skipped = 2,
	Created = Added,
	Inserted = Added,
	Success = Added, // ZalsaLioExternalSyncNext grants access groups on it, as ZalsaLioExternalSyncHantverksdat does for Inserted
	Updated = Modified,
	Failure = Skipped, // ZalsaLioInfrastructure returns it for a skipped user
	Failed = Skipped,
}
