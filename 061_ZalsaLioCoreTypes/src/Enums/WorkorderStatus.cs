namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// The zero default is Ongoing. New is 6 and Undefined is 99, so the numbers do not follow a
/// sequence of steps.
/// </summary>
public enum WorkorderStatus
{
	Ongoing = 0,
	OnHold = 1,
	Completed = 2,
	Billing = 3,
	Invoiced = 4,
	Canceled = 5,
	New = 6,
	Undefined = 99
}
