/*
 * Handles generic dictionary properties: for a segment like "Attributes['color']" it makes sure a
 * dictionary exists, then either stores the converted value under key "color" and ends, or returns
 * the object under that key to continue the walk.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;

public class DictionaryExportType : BaseExportType
{
    private static readonly Type[] AssignableTypes = new[]
    {
        typeof(IDictionary<,>),
        typeof(Dictionary<,>)
    };

    protected override bool Applies(ExportTypeMeta meta)
    {
        return meta.PropertyType.IsGenericType && AssignableTypes.Any(x => x.IsAssignableFrom(meta.PropertyType.GetGenericTypeDefinition()));
    }

    protected override ValueTuple<Type, object> Execute(ExportTypeMeta meta)
    {
        var currentInstance = meta.CurrentPropertyInfo.GetValue(meta.CurrentTarget) ?? Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(meta.PropertyType.GenericTypeArguments));

        if (currentInstance is not IDictionary iDictionary)
        {
            return new ValueTuple<Type, object>(null, null);
        }

        // A newly created dictionary is always empty, so this assigns it; an existing empty one is
        // assigned again.
        if (iDictionary.Keys.Count == 0)
        {
            meta.CurrentPropertyInfo.SetValue(meta.CurrentTarget, currentInstance);
        }

        var regexMatch = Regex.Match(meta.Path, @"(?<property>.*)\['(?<key>.*)'\]");
        // The key text is converted to the key type; without a ['...'] part it is the empty
        // string.
        object key = regexMatch.Groups["key"].Value == null ? null : Convert.ChangeType(regexMatch.Groups["key"].Value, meta.PropertyType.GenericTypeArguments[0]);

        if (CanConvertTo(meta.PropertyType.GenericTypeArguments[1]))
        {
            object value = meta.Value == null ? null : Convert.ChangeType(meta.Value, meta.PropertyType.GenericTypeArguments[1]);
            // Add throws if the key is already present.
            iDictionary.Add(key, value);

            return new ValueTuple<Type, object>(null, null);
        }

        // The non-generic indexer returns null for a missing key, so an existing nested object is
        // reused; otherwise a new one is made with a parameterless constructor.
        if (iDictionary[key] != null)
        {
            return new ValueTuple<Type, object>(meta.PropertyType.GenericTypeArguments[1], iDictionary[key]);
        }

        var newInstance = Activator.CreateInstance(meta.PropertyType.GenericTypeArguments[1]);
        iDictionary.Add(key, newInstance);

        return new ValueTuple<Type, object>(meta.PropertyType.GenericTypeArguments[1], newInstance);
    }
}
