/*
 * Factories and fields for double and double?. The base class converts the incoming value; the
 * factory here only wraps the result in the matching field, which passes true with the value to
 * its base.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class DoubleModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<double>
{
    protected override IModelValueMappingField<double> Create(double value)
    {
        return new DoubleModelValueMappingField(value);
    }
}

public class DoubleModelValueMappingField : BaseModelValueMappingField<double>
{
    public DoubleModelValueMappingField(double value) : base(true, value)
    {
    }
}

/// <summary>
/// Because default(double?) is null, a null value with a nullable T yields a field holding null.
/// </summary>
public class NullableDoubleModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<double?>
{
    protected override IModelValueMappingField<double?> Create(double? value)
    {
        return new NullableDoubleModelValueMappingField(value);
    }
}

public class NullableDoubleModelValueMappingField : BaseModelValueMappingField<double?>
{
    public NullableDoubleModelValueMappingField(double? value) : base(true, value)
    {
    }
}
