/*
 * Tax reduction kinds, where None is 0, so an unset value equals None.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum TaxReductionType
{
	None = 0,
	Rot = 1,
	Rut = 2,
	Green = 3
}
