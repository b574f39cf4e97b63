/*
 * Import outcome with a success flag; out T lets a derived result pass as its base type.
 */
namespace ZalsaLio.Core.Types.Import;

public interface IImportResult<out T>
{
	bool Success { get; }
	T    Result  { get; }
}
