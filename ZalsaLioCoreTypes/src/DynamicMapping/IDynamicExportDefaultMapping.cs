/*
 * Pairs a target property name with a function that reads its value from a source object.
 */
using System;

namespace ZalsaLio.Core.Types.DynamicMapping
{
    public interface IDynamicExportDefaultMapping<in TSource>
    {
        string MapToProperty { get; }
        Func<TSource, object> GetValue { get; }
    }
}
