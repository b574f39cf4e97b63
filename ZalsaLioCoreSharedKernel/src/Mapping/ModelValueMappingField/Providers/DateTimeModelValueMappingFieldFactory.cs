/*
 * Factories and fields for DateTime and DateTime?. Each factory wraps the value the base class
 * resolved in the matching field, and that field passes true with the value to its base, where the
 * unmapped field passes false.
 */
using ZalsaLio.Core.Types.ModelValueMapping;
using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public class DateTimeModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<DateTime>
{
    protected override IModelValueMappingField<DateTime> Create(DateTime value)
    {
        return new DateTimeModelValueMappingField(value);
    }
}

public class DateTimeModelValueMappingField : BaseModelValueMappingField<DateTime>
{
    public DateTimeModelValueMappingField(DateTime value) : base(true, value)
    {
    }
}

/// <summary>
/// When T is nullable, a null value becomes a field holding null.
/// </summary>
public class NullableDateTimeModelValueMappingFieldFactory : BaseModelValueMappingFieldFactory<DateTime?>
{
    protected override IModelValueMappingField<DateTime?> Create(DateTime? value)
    {
        return new NullableDateTimeModelValueMappingField(value);
    }
}

public class NullableDateTimeModelValueMappingField : BaseModelValueMappingField<DateTime?>
{
    public NullableDateTimeModelValueMappingField(DateTime? value) : base(true, value)
    {
    }
}
