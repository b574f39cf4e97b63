/*
 * Factories and fields for long and long?. Conversion is the base class's general path; each
 * factory wraps the result in its field, which passes true with the value to its base.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class LongModelValueFromStringMappingFieldFactory : BaseModelValueMappingFieldFactory<long>
{
    protected override IModelValueMappingField<long> Create(long value)
    {
        return new LongModelValueMappingField(value);
    }
}

public class LongModelValueMappingField : BaseModelValueMappingField<long>
{
    public LongModelValueMappingField(long value) : base(true, value)
    {
    }
}

/// <summary>
/// With T nullable, a null value becomes a field holding null, because default(long?) is null.
/// </summary>
public class NullableLongModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<long?>
{
    protected override IModelValueMappingField<long?> Create(long? value)
    {
        return new NullableLongModelValueMappingField(value);
    }
}

public class NullableLongModelValueMappingField : BaseModelValueMappingField<long?>
{
    public NullableLongModelValueMappingField(long? value) : base(true, value)
    {
    }
}
