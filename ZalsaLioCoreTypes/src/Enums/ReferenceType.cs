/*
 * Reference kinds, where WorkOrder and Workorders are aliases that equal Workorder (1).
 */
namespace ZalsaLio.Core.Types.Enums;

public enum ReferenceType
{
	Unknown = 0,
	Workorder = 1,
	Project = 2,
	WorkOrder = Workorder,
	Workorders = Workorder,
	OrderInformation = 3
}
