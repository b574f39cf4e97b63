/*
 * Field returned when no conversion applies; it passes false and default(T) to its base.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class UnmappedModelValueMappingField<T> : BaseModelValueMappingField<T>
{
    public UnmappedModelValueMappingField(): base(false, default(T))
    {
    }
}
