/*
 * Resource kinds numbered 0 to 19, with Salesman as the default 0; the upper-case names at the end
 * alias earlier members and add no values.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum ResourceType
{
	Salesman = 0,
	Article = 1,
	Keycard = 2,
	Schedule = 3,
	GuideTemplate = 4,
	Vehicle = 5,
	GpsUnit = 6,
	Workorder = 7,
	Cabinet = 8,
	Project = 9,
	DateTime = 10,
	SalaryReport = 11,
	Desktop = 12,
	Note = 13,
	NoteAddition = 14,
	Timereport = 15,
	TimereportLine = 16,
	Tracking = 17,
	Crm = 18,
	ResourceGroup = 19,
	WORKORDER = Workorder,
	TIMEREPORT = Timereport,
	TRACKING = Tracking,
}
