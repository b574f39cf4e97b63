/*
 * Factories and fields for int and int?. Each factory wraps the base-converted value in its field,
 * which passes true with the value to its base constructor.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class IntModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<int>
{
    protected override IModelValueMappingField<int> Create(int value)
    {
        return new IntModelValueMappingField(value);
    }
}

public class IntModelValueMappingField : BaseModelValueMappingField<int>
{
    public IntModelValueMappingField(int value) : base(true, value)
    {
    }
}

/// <summary>
/// With T nullable, a null input yields a field holding null, since default(int?) is null.
/// </summary>
public class NullableIntModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<int?>
{
    protected override IModelValueMappingField<int?> Create(int? value)
    {
        return new NullableIntModelValueMappingField(value);
    }
}

public class NullableIntModelValueMappingField : BaseModelValueMappingField<int?>
{
    public NullableIntModelValueMappingField(int? value) : base(true, value)
    {
    }
}
