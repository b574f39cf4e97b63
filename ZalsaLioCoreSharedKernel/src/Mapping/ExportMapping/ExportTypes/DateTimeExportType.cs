/*
 * Handler for DateTime properties that writes the value and always ends the walk with (null,
 * null).
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class DateTimeExportType : BaseExportType
{
    protected override bool Applies(ExportTypeMeta meta)
    {
        return meta.PropertyType == typeof(DateTime) || meta.PropertyType == typeof(DateTime?);
    }

    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        if (meta.Value?.GetType() == typeof(DateTime))
        {
            meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, meta.Value);
            return new ValueTuple<Type, object>(null, null);
        }

        // Other values are parsed from their text with the current culture; a null or unparsable
        // value leaves the property unchanged.
        if (DateTime.TryParse(meta.Value?.ToString(), out DateTime result))
        {
            meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, result);
        }

        return new ValueTuple<Type, object>(null, null);
    }
}
