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
        // Assigned without conversion, unlike the value handler.
        meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, meta.Value);
        return new ValueTuple<Type, object>(null, null);
    }
}
