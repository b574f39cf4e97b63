namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Only one member, value 0, which is also the default.
/// </summary>
public enum SalesmanSpecification
{
	ImportByEmployeeNumber = 0,
	Import = ImportByEmployeeNumber // ImportByEmployeeNumberFactory applies to it
}
