/*
 * Contract for a property name plus a function producing its default from the model.
 */
using System;

namespace ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping
{
    public interface IDymanicMappingDefaultValue<T> where T : class
    {
        string PropertyName { get; }
        Func<T, object> DefaultMapping { get; }
    }
}
