/*
 * Handles generic IEnumerable<T> or List<T> properties. It makes sure a List<T> is present, then
 * appends either the converted value, ending the walk, or a new T that becomes the next target.
 * Every call appends; existing elements are never searched.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Types.DynamicMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class ListExportType : BaseExportType
{
    private static readonly Type[] AssignableTypes = new[]
    {
        typeof(IEnumerable<>),
        typeof(List<>)
    };

    protected override bool Applies(ExportTypeMeta meta)
    {
        return meta.PropertyType.IsGenericType && AssignableTypes.Any(x => x.IsAssignableFrom(meta.PropertyType.GetGenericTypeDefinition()));
    }

    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        var currentInstance = meta.CurrentPropertyInfo.GetValue(meta.CurrentTarget);
        if (currentInstance == null)
        {
            currentInstance = Activator.CreateInstance(typeof(List<>).MakeGenericType(meta.PropertyType.GenericTypeArguments));
            meta.CurrentPropertyInfo.SetValue(meta.CurrentTarget, currentInstance);
        }

        // Looked up on the runtime collection type with T as parameter; if that type has no such
        // Add, nothing is appended.
        var addMethod = currentInstance.GetType().GetMethod("Add", meta.PropertyType.GenericTypeArguments);

        if (CanConvertTo(meta.PropertyType.GenericTypeArguments[0]))
        {
            // Convert.ChangeType throws if the value can't become T.
            object convertedValue = meta.Value == null ? null : Convert.ChangeType(meta.Value, meta.PropertyType.GenericTypeArguments[0]);
            addMethod?.Invoke(currentInstance, new[] { convertedValue });
            return new ValueTuple<Type, object>(null, null);
        }

        var instanceToAdd = Activator.CreateInstance(meta.PropertyType.GenericTypeArguments[0]);
        var typeOfInstance = meta.PropertyType.GenericTypeArguments[0];

        addMethod?.Invoke(currentInstance, new[] { instanceToAdd });

        // A filter like "Items[?(@.code=='A1')]" yields property "code" and value "A1", which is
        // written to the new element; only letters are read as the property name.
        var regexMatch = Regex.Match(meta.Path, @"\[\?\(@\.(?<property>[a-zA-Z]*).*'(?<value>.*)'\)\]");
        if (!regexMatch.Success)
        {
            return new ValueTuple<Type, object>(typeOfInstance, instanceToAdd);
        }

        var prop = typeOfInstance.GetProperties().FirstOrDefault(x => x.Name.Equals(regexMatch.Groups["property"].Value, StringComparison.OrdinalIgnoreCase));

        if (prop == null)
        {
            return new ValueTuple<Type, object>(typeOfInstance, instanceToAdd);
        }

        Type currentType = IsNullableType(prop.PropertyType)
            ? Nullable.GetUnderlyingType(prop.PropertyType)
            : prop.PropertyType;

        // The filter value is set only when that property's type is string or primitive.
        if (CanConvertTo(currentType))
        {

            object val = regexMatch.Groups["value"].Value == null ? null : Convert.ChangeType(regexMatch.Groups["value"].Value, currentType);
            prop.SetValue(instanceToAdd, val);
        }

        return new ValueTuple<Type, object>(typeOfInstance, instanceToAdd);
    }
}
