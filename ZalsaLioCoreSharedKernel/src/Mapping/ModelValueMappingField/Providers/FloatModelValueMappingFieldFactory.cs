/*
 * Factories and fields for float and float?. After the base class converts the value, each factory
 * wraps it in the matching field, and that field passes true and the value to its base.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class FloatModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<float>
{
    protected override IModelValueMappingField<float> Create(float value)
    {
        return new FloatModelValueMappingField(value);
    }
}

public class FloatModelValueMappingField : BaseModelValueMappingField<float>
{
    public FloatModelValueMappingField(float value) : base(true, value)
    {
    }
}

/// <summary>
/// A null value with a nullable T gives a field holding null, as default(float?) is null.
/// </summary>
public class FloatNullableModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<float?>
{
    protected override IModelValueMappingField<float?> Create(float? value)
    {
        return new FloatNullableModelValueMappingField(value);
    }
}

public class FloatNullableModelValueMappingField : BaseModelValueMappingField<float?>
{
    public FloatNullableModelValueMappingField(float? value) : base(true, value)
    {
    }
}
