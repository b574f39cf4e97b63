/*
 * SMS kinds, where OneWay shares 0 with Text, so the two compare equal.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum SmsType
{
	Text = 0,
	Binary = 1,
	Flash = 2,
	OneWay = Text,
}
