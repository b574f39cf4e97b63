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
	Success = Added, // 012 grants access groups on it, as 009 does for Inserted
	Updated = Modified,
	Failure = Skipped, // 028 returns it for a skipped user
	Failed = Skipped,
}
