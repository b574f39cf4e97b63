/*
 * Builds a typed mapping field from a value and that value's runtime type.
 */
using System;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField
{
    public interface IModelValueMappingFieldStategy
    {
        IModelValueMappingField<TFieldType> Create<TFieldType>(Type valueType, object value);
    }
}
