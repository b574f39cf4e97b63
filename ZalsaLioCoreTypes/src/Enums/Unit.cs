/*
 * Quantity units numbered 0 to 3, with NumberOf as the default 0.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum Unit
{
	NumberOf = 0,
	TimeMinutes = 1,
	TimeHours = 2,
	DistanceKm = 3
}
