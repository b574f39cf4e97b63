/*
 * Three import outcomes, with Imported as the default value 0.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum ImportStatus
{
	Imported = 0,
	Updated = 1,
	Failed = 2
}
