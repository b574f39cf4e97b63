/*
 * Work order debit methods numbered 0 to 3, with Automatic as the default 0.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum WorkorderDebitMethod
{
	Automatic = 0,
	Ongoing = 1,
	FixedPrice = 2,
	Calculation = 3
}
