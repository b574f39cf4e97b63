using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class EnumExportType : BaseExportType
{
    /// <summary>
    /// Placed after the value handler, since enums are not primitive.
    /// </summary>
    protected override bool Applies(ExportTypeMeta meta)
    {
        return meta.PropertyType.IsEnum;
    }

    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        // Text values are parsed into the enum; other values are assigned without conversion.
        var value = meta.Value is string text ? Enum.Parse(meta.PropertyType, text) : meta.Value;
        meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, value);
        return new ValueTuple<Type, object>(null, null);
    }
}
