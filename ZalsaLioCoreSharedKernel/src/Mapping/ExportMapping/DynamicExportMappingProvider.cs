/*
 * Builds an export object of type TResult from a source object by writing values along dotted
 * property paths. The public ExportAs binds the source to a fresh provider that shares the
 * configured mappings. It creates TResult, applies the fixed default mappings, then the configured
 * dynamic ones. GetPropertiesFromPath splits each path into segments, and SetProperty hands every
 * segment to a chain of export-type handlers. A handler either writes the value and ends the walk,
 * or returns the type and object that the next segment continues from.
 */
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;

public class DynamicExportMappingProvider<TSource>
{
    /// <summary>
    /// Set only by the private constructor, so on the instance built with the public constructor it
    /// keeps its default.
    /// </summary>
    private readonly TSource _source;
    private readonly IEnumerable<IDynamicExportDefaultMapping<TSource>> _defaultMappings;
    private readonly IList<IModelValueMappingDtoResult> _dynamicMappings;
    /// <summary>
    /// Keyed by a dynamic mapping's Property name; each function reads that value from the source,
    /// and dynamic mappings with no entry here are skipped.
    /// </summary>
    private readonly IDictionary<string, Func<TSource, object>> _propertyNameMapping;
    private readonly string _externalSystem;

    public DynamicExportMappingProvider(IEnumerable<IDynamicExportDefaultMapping<TSource>> defaultMappings,
        IList<IModelValueMappingDtoResult> dynamicMappings,
        IDictionary<string, Func<TSource, object>> propertyNameMapping, string externalSystem)
    {
        _defaultMappings = defaultMappings;
        _dynamicMappings = dynamicMappings;
        _propertyNameMapping = propertyNameMapping;
        _externalSystem = externalSystem;
    }

    private DynamicExportMappingProvider(TSource source,
        IEnumerable<IDynamicExportDefaultMapping<TSource>> defaultMappings, IList<IModelValueMappingDtoResult> dynamicMappings,
        IDictionary<string, Func<TSource, object>> propertyNameMapping, string externalSystem)
    {
        _source = source;
        _defaultMappings = defaultMappings;
        _dynamicMappings = dynamicMappings;
        _propertyNameMapping = propertyNameMapping;
        _externalSystem = externalSystem;
    }

    /// <summary>
    /// A new provider per call keeps the source out of this shared instance; the collections are
    /// passed as references.
    /// </summary>
    public TResult ExportAs<TResult>(TSource source)
    {
        var provider = new DynamicExportMappingProvider<TSource>(source, _defaultMappings, _dynamicMappings, _propertyNameMapping, _externalSystem);
        return provider.ExportAs<TResult>();
    }

    private TResult ExportAs<TResult>()
    {
        // TResult needs a public parameterless constructor.
        var result = Activator.CreateInstance<TResult>();

        // Defaults run first, so a dynamic mapping to the same scalar path overwrites the default,
        // while two mappings into a list path each add an element.
        result = SetDefaultMappings(result);
        result = SetDynamicMappings(result);
        return result;
    }

    private TResult SetDefaultMappings<TResult>(TResult exportModel)
    {
        foreach (var defaultMapping in _defaultMappings)
        {
            SetProperty(exportModel, defaultMapping.MapToProperty, defaultMapping.GetValue(_source));
        }

        return exportModel;
    }

    private static void SetProperty<T>(T target, string propertyPath, object setValue)
    {
        SetProperty(typeof(T), target, propertyPath, setValue);
    }

    private static void SetProperty(Type type, object target, string propertyPath, object setValue)
    {
        Type parentType = type;
        object currentTarget = target;

        IList<string> types = GetPropertiesFromPath(propertyPath).ToList();
        // Handlers are tried in this order and the first whose Applies is true handles the
        // segment; ObjectExportType applies to every type, so it takes whatever the earlier ones
        // reject.
        var listExportType = new DictionaryExportType();
        listExportType
            .SetNext(new ListExportType())
            .SetNext(new ValueExportType())
            .SetNext(new DateTimeExportType())
            .SetNext(new EnumExportType())
            .SetNext(new ObjectExportType());

        foreach (string property in types)
        {
            // A bracket part such as "['key']" is cut off for the property lookup but kept in the
            // segment passed on as Path; a segment starting with '[' (gate 0) is looked up as
            // written.
            int gate = property.IndexOf('[');
            string prop = gate > 0 ? property.Substring(0, gate) : property;
            var currentPropertyInfo = parentType.GetProperties().FirstOrDefault(x =>
                x.Name.Equals(prop, StringComparison.OrdinalIgnoreCase));

            // An unknown name ends the walk quietly, and objects created for earlier segments stay
            // on the target.
            if (currentPropertyInfo == null)
            {
                return;
            }

            Type currentType = IsNullableType(currentPropertyInfo.PropertyType)
                ? Nullable.GetUnderlyingType(currentPropertyInfo.PropertyType)
                : currentPropertyInfo.PropertyType;

            if (currentType == null)
            {
                return;
            }

            var meta = new ExportTypeMeta(currentType, currentTarget, currentPropertyInfo, property, setValue);
            (parentType, currentTarget) = listExportType.Invoke(meta);
        }
    }

    /// <summary>
    /// Splits on dots outside brackets: "Customer.Tags['a.b'].Name" gives "Customer", "Tags['a.b']"
    /// and "Name". An empty path yields one empty segment, which then matches no property.
    /// </summary>
    private static IEnumerable<string> GetPropertiesFromPath(string input)
    {
        bool ignoredot = false;
        List<char> current = new List<char>();

        foreach (char c in input)
        {
            switch (c)
            {
                case '[':
                    ignoredot = true;
                    current.Add(c);
                    continue;
                case ']':
                    // Any ']' ends bracket mode, so brackets don't nest.
                    ignoredot = false;
                    current.Add(c);
                    continue;
                case '.':
                    if (ignoredot)
                    {
                        current.Add(c);
                        continue;
                    }
                    yield return new string(current.ToArray());
                    current.Clear();
                    continue;
            }
            current.Add(c);
        }

        yield return new string(current.ToArray());
    }

    private TResult SetDynamicMappings<TResult>(TResult exportModel)
    {
        foreach (DynamicMapping dynamicMapping in GetDynamicMappings())
        {
            SetProperty(exportModel, dynamicMapping.Property, dynamicMapping.Value);
        }

        return exportModel;
    }

    private IEnumerable<DynamicMapping> GetDynamicMappings()
    {
        foreach (IModelValueMappingDtoResult mapping in _dynamicMappings)
        {
            if (!_propertyNameMapping.ContainsKey(mapping.Property)) continue;

            object mappedValue = _propertyNameMapping[mapping.Property].Invoke(_source);

            // A null source value produces no mappings at all.
            if (mappedValue == null) continue;

            // For field type "property" the mapping goes on only when the source value's text
            // equals NoValue's text: source 5 with NoValue "5" passes, and a null NoValue never
            // matches.
            if (mapping.FieldType == "property" && !mappedValue.ToString().Equals(mapping.NoValue?.ToString()))
            {
                continue;
            }

            foreach (var group in mapping.MappingGroups)
            {
                // Only entries for this external system, compared ignoring case and having a
                // target Property, are emitted, so one mapping can yield several targets.
                foreach (var propertyValueMapping in group.Mappings.Where(x =>
                             x.Integration.Equals(_externalSystem, StringComparison.OrdinalIgnoreCase) &&
                             !string.IsNullOrEmpty(x.Property)))
                {
                    yield return new DynamicMapping(propertyValueMapping, mapping, mappedValue);
                }
            }
        }
    }

    private static bool IsNullableType(Type type)
    {
        return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>);
    }

    private class DynamicMapping
    {
        private readonly IPropertyValueMapping _propertyValueMapping;
        private readonly IModelValueMappingDtoResult _modelValueMapping;
        private readonly object _mappedValue;

        public DynamicMapping(IPropertyValueMapping propertyValueMapping, IModelValueMappingDtoResult modelValueMapping, object mappedValue)
        {
            _propertyValueMapping = propertyValueMapping;
            _modelValueMapping = modelValueMapping;
            _mappedValue = mappedValue;
        }

        /// <summary>
        /// For field type "property" the entry's own configured value is written instead of the
        /// source value.
        /// </summary>
        public object Value => _modelValueMapping.FieldType == "property" ? _propertyValueMapping.Value : _mappedValue;
        public string Property => _propertyValueMapping.Property;
    }
}
