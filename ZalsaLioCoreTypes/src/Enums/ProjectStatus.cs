/*
 * Project statuses where several aliases share numbers, and 0 and 3 have no member.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum ProjectStatus
{
	Ongoing = 1,
	Completed = 2,
	Billing = 4,
	Cancelled = 5,
	Invoiced = 6,
	ProjectFinished = Completed,
	OkToInvoice = Billing,
	Approved = Invoiced,
	NotApproved = 7, // nothing names its number
}
