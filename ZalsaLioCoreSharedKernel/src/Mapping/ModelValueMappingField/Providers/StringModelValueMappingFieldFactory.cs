/*
 * Factory and field for string values. A null value with T string ends unmapped, since string is
 * not a Nullable<T>.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class StringModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<string>
{
    protected override IModelValueMappingField<string> Create(string value)
    {
        return new StringModelValueMappingField(value);
    }
}

public class StringModelValueMappingField : BaseModelValueMappingField<string>
{
    public StringModelValueMappingField(string value) : base(true, value)
    {
    }
}
