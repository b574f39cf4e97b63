/*
 * Vehicle history events numbered 1 to 8, where the later names alias earlier values and 0 has no
 * member.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum VehicleHistoryEvent
{
	RegisteredInRekyl = 1,
	VehicleBought = 2,
	VehicleSold = 3,
	InTraffic = 4,
	NotInTraffic = 5,
	Approved = 6,
	Failed = 7,
	UsageForbidden = 8,
	Created = RegisteredInRekyl,
	ApprovedForTraffic = Approved,
	InspectionHasFailed = Failed,
	InspectionHasRedTag = UsageForbidden // ZalsaLioServices logs a usage ban for it
}
