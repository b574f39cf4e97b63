/*
 * Salesman statuses numbered 0 to 2, with Aktiv as the default value.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum SalesmanStatus
{
	Aktiv = 0,
	Vilande = 1,
	Slutat = 2
}
