/*
 * Time report statuses where Undefined is -1, so the default 0 reads as Submitted.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum TimereportStatus
{
	Undefined = -1,
	Submitted = 0,
	Certified = 1,
	Fail = 2,
	Started = 3,
	Canceled = 4, // Used for i-Auditor
	Waiting = 5,
	Approved = Certified,
}
