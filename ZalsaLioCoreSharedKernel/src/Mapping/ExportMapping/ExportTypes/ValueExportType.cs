/*
 * Handler for string and primitive properties: converts the value to the property type with
 * Convert.ChangeType, assigns it, keeps null as null, and ends the walk.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class ValueExportType : BaseExportType
{
    protected override bool Applies(ExportTypeMeta meta)
    {
        return CanConvertTo(meta.PropertyType);
    }

    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        object convertedValue = meta.Value == null ? null : Convert.ChangeType(meta.Value, meta.PropertyType);

        meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, convertedValue);
        return new ValueTuple<Type, object>(null, null);
    }
}
