/*
 * One candidate builder for typed mapping fields: AppliesTo reports whether it handles a given
 * field type and value type, and Create wraps the value.
 */
using System;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField
{
    public interface IModelValueMappingFieldFactory
    {
        bool AppliesTo(Type fieldType,Type valueType);
        IModelValueMappingField<TFieldType> Create<TFieldType>(object value);
    }
}
