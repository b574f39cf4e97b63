/*
 * Immutable pair of a property name and a function that computes that property's default from a
 * model of type T. Both are set once in the constructor and neither is checked for null.
 */
using System;

namespace ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping
{
    public class DymanicMappingDefaultValue<T> : IDymanicMappingDefaultValue<T> where T : class
    {
        public string PropertyName { get; }
        public Func<T, object> DefaultMapping { get; }

        public DymanicMappingDefaultValue(string propertyName,Func<T,object> defaultMapping)
        {
            PropertyName = propertyName;
            DefaultMapping = defaultMapping;
        }
    }
}
