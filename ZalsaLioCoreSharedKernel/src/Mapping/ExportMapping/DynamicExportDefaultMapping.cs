/*
 * Pairs a target property path with a function that reads its value from the source object; the
 * export provider writes every pair before the dynamic mappings.
 */
using System;
using ZalsaLio.Core.Types.DynamicMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;

public class DynamicExportDefaultMapping<TSource> : IDynamicExportDefaultMapping<TSource>
{
    public string MapToProperty { get; }
    public Func<TSource, object> GetValue { get; }

    public DynamicExportDefaultMapping(string mapToProperty, Func<TSource, object> value)
    {
        MapToProperty = mapToProperty;
        GetValue = value;
    }
}
