namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Added = 0 is what an unset import status holds.
/// </summary>
public enum SalesmanImportStatus
{
	Added = 0,
	Modified = 1,
	Skipped = 2
}
