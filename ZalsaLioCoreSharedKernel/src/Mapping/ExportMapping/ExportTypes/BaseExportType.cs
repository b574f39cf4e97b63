/*
 * Base of a chain of handlers: each one says whether it applies to a path step and, if not, passes
 * the step to the handler given to SetNext.
 */
using System;
using System.ComponentModel;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public abstract class BaseExportType : IExportType
{
    private readonly TypeConverter _typeConverter;
    private IExportType _next;

    protected BaseExportType()
    {
        _typeConverter = new TypeConverter();
    }

    protected abstract bool Applies(ExportTypeMeta meta);

    protected abstract ValueTuple<Type, object> Execute(ExportTypeMeta meta);

    public IExportType SetNext(IExportType exportType)
    {
        _next = exportType;
        return _next;
    }

    public ValueTuple<Type, object> Invoke(ExportTypeMeta meta)
    {
        // With no applying handler and no next one, (null, null) comes back.
        return Applies(meta) ? Execute(meta) : _next?.Invoke(meta) ?? new ValueTuple<Type, object>(null, null);
    }

    protected static bool IsNullableType(Type type)
    {
        return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>);
    }

    protected bool CanConvertTo(Type type)
    {
        // A plain TypeConverter reports only string as a target, so this holds for string and
        // primitives; decimal and DateTime aren't primitive.
        return _typeConverter.CanConvertTo(type) || type.IsPrimitive;
    }
}
