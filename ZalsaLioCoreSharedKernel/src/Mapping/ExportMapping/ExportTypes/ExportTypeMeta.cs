/*
 * Carries one path step to a handler: the nullable-unwrapped property type, the object owning it,
 * its PropertyInfo, the raw segment text with any bracket part, and the value to write.
 */
using System;
using System.Reflection;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class ExportTypeMeta
{
    public ExportTypeMeta(Type propertyType, object currentTarget, PropertyInfo currentPropertyInfo, string path, object value)
    {
        PropertyType = propertyType;
        CurrentTarget = currentTarget;
        CurrentPropertyInfo = currentPropertyInfo;
        Path = path;
        Value = value;
    }
    public Type PropertyType { get; private set; }
    public object CurrentTarget { get; private set; }
    public PropertyInfo CurrentPropertyInfo { get; private set; }
    public string Path { get; private set; }
    public object Value { get; }
}
