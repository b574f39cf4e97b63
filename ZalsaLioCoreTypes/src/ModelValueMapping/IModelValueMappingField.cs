/*
 * A typed mapped value that is read with a fallback the caller supplies.
 */
namespace ZalsaLio.Core.Types.ModelValueMapping;

public interface IModelValueMappingField<T>
{
	T GetValueOrDefault(T defaultValue);
}
