/*
 * Work order kinds with no member for 4 and Workorder as the default 0.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum WorkorderType
{
	Workorder = 0,
	RunCommand = 1,
	EmergencyOrder = 2,
	InternalOrder = 3,
	RentalOrder = 5
}
