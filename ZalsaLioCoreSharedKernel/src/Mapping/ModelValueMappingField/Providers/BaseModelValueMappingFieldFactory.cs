/*
 * Base for factories that wrap a value in a typed mapping field for one field type. AppliesTo
 * matches on that field type alone and ignores the value type. Create tries the value as is, then
 * a TypeConverter conversion, then a conversion of its text, and otherwise returns an unmapped
 * field.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;

public abstract class BaseModelValueMappingFieldFactory<TFieldType> : IModelValueMappingFieldFactory
{
    protected abstract IModelValueMappingField<TFieldType> Create(TFieldType value);

    public bool AppliesTo(Type fieldType, Type valueType)
    {
        return fieldType == typeof(TFieldType);
    }

    public virtual IModelValueMappingField<T> Create<T>(object value)
    {
        if (value is TFieldType val)
        {
            // The cast gives null when T is not TFieldType.
            return Create(val) as IModelValueMappingField<T>;
        }

        if (value != null && TryConvert(value, out TFieldType convertedValue))
        {
            return Create(convertedValue) as IModelValueMappingField<T>;
        }

        if (value != null && TryConvert(value.ToString(), out TFieldType convertedValueFromString))
        {
            return Create(convertedValueFromString) as IModelValueMappingField<T>;
        }

        // A null value gives a field holding default(TFieldType) when T is nullable, e.g. null for
        // int?; otherwise it ends unmapped.
        if (value == null && Nullable.GetUnderlyingType(typeof(T)) != null)
        {
            return Create(default(TFieldType)) as IModelValueMappingField<T>;
        }

        return new UnmappedModelValueMappingField<T>();
    }

    private bool TryConvert(object value, out TFieldType convertedValue)
    {
        convertedValue = default;
        // The value's own converter is asked first; then TFieldType's converter, which must also
        // judge the value valid, converts from it with the invariant culture.
        TypeConverter converter = TypeDescriptor.GetConverter(value.GetType());
        if (converter.CanConvertTo(typeof(TFieldType)))
        {
            convertedValue = (TFieldType)converter.ConvertTo(value, typeof(TFieldType));
            return true;
        }
        converter = TypeDescriptor.GetConverter(typeof(TFieldType));
        if (converter.CanConvertFrom(value.GetType()) && converter.IsValid(value))
        {
            convertedValue = (TFieldType)converter.ConvertFrom(null, CultureInfo.InvariantCulture, value);
            return true;
        }

        return false;
    }
}
