using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class ObjectExportType : BaseExportType
{
    protected override bool Applies(ExportTypeMeta meta)
    {
        return true;
    }

    /// <summary>
    /// Catch-all handler. It reuses an existing value when present, otherwise it creates a new instance, so the
    /// type needs a parameterless constructor.
    /// </summary>
    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        var currentInstance = meta.CurrentPropertyInfo?.GetValue(meta.CurrentTarget)
            ?? Activator.CreateInstance(meta.PropertyType);
        meta.CurrentPropertyInfo?.SetValue(meta.CurrentTarget, currentInstance);

        return new ValueTuple<Type, object>(meta.PropertyType, currentInstance);
    }
}
