/*
 * Factories and fields for decimal and decimal?. Each factory puts the value the base class
 * converted into its matching field, and that field hands true and the value to its base, as every
 * mapped field here does.
 */
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class DecimalModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<decimal>
{
    protected override IModelValueMappingField<decimal> Create(decimal value)
    {
        return new DecimalModelValueMappingField(value);
    }
}

public class DecimalModelValueMappingField : BaseModelValueMappingField<decimal>
{
    public DecimalModelValueMappingField(decimal value) : base(true, value)
    {
    }
}

/// <summary>
/// Here default(decimal?) is null, so a null input can give a field holding null.
/// </summary>
public class DecimalNullableModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<decimal?>
{
    protected override IModelValueMappingField<decimal?> Create(decimal? value)
    {
        return new DecimalNullableModelValueMappingField(value);
    }
}

public class DecimalNullableModelValueMappingField : BaseModelValueMappingField<decimal?>
{
    public DecimalNullableModelValueMappingField(decimal? value) : base(true, value)
    {
    }
}
