/*
 * Resolves a value for one named target property by evaluating configured mapping rules against a
 * JSON snapshot of a model, for one external system, and falls back to default-mapping delegates
 * or caller-supplied defaults. Each public getter calls a private static Try method. That method
 * filters mappings by Property and walks their groups. In each group it takes the first entry
 * whose Integration equals the external system name, ignoring case, and whose conditions all hold.
 * Typed results are wrapped into fields by the field strategy. All inputs come from the provider
 * model given at construction, and the fields are readonly.
 */
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField.Providers;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField;
using ZalsaLio.Core.Types.ModelValueMapping;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMapping
{
    /// <summary>
    /// Provider for one model of type T; the external system, rules, JSON snapshot and typed model
    /// all come from the injected provider model.
    /// </summary>
    public class ModelValueMappingProvider<T> : IModelValueMappingProvider where T : class
    {
        /// <summary>
        /// Turns a raw value and its runtime type into a typed mapping field by choosing a matching
        /// factory.
        /// </summary>
        private readonly IModelValueMappingFieldStategy _modelValueMappingFieldStategy;
        private readonly IModelValueMappingProviderModel<T> _mappingProviderModel;

        public ModelValueMappingProvider(IModelValueMappingFieldStategy modelValueMappingFieldStategy, IModelValueMappingProviderModel<T> mappingProviderModel)
        {
            _modelValueMappingFieldStategy = modelValueMappingFieldStategy;
            _mappingProviderModel = mappingProviderModel;
        }

        /// <summary>
        /// Lookup order: first a configured rule, then the first default mapping with the same
        /// PropertyName, invoked on the typed model, then the caller's defaultValue. A missing
        /// default mapping and a null delegate result both end in the caller default.
        /// </summary>
        public IModelValueMappingField<TFieldType> GetMappedModelValueOrDefault<TFieldType, TValue>(string property, TValue defaultValue)
        {
            // The rule result is always a string, so typeof(string) is passed and the strategy
            // must have a factory that converts from string to TFieldType.
            if (TryGetMappedModelValue(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return _modelValueMappingFieldStategy.Create<TFieldType>(typeof(string), result);

            // When DefaultMappings is null, ?. yields null, so the method goes straight to the
            // caller default.
            var defaultMapping = _mappingProviderModel.DefaultMappings?.FirstOrDefault(x => x.PropertyName == property);
            if (defaultMapping == null)
                return _modelValueMappingFieldStategy.Create<TFieldType>(typeof(TValue), defaultValue);

            var defaultObject = defaultMapping.DefaultMapping(_mappingProviderModel.Model);
            if (defaultObject == null)
                return _modelValueMappingFieldStategy.Create<TFieldType>(typeof(TValue), defaultValue);

            // The runtime type is used rather than TValue, so a delegate returning a boxed int is
            // matched as typeof(int).
            return _modelValueMappingFieldStategy.Create<TFieldType>(defaultObject.GetType(), defaultObject);
        }

        /// <summary>
        /// Returns the NoValue of the mapping whose rule matched. Unlike the OrDefault variant,
        /// having no rule and no default gives an unmapped field rather than a default value.
        /// </summary>
        public IModelValueMappingField<int?> GetMappedPropertyValueNo(string property)
        {
            if (TryGetMappedPropertyValueNo(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return _modelValueMappingFieldStategy.Create<int?>(typeof(int?), result);

            var defaultMapping = _mappingProviderModel.DefaultMappings?.FirstOrDefault(x => x.PropertyName == property);
            if (defaultMapping == null)
                return new UnmappedModelValueMappingField<int?>();

            var defaultObject = defaultMapping.DefaultMapping(_mappingProviderModel.Model);
            if (defaultObject == null)
                return new UnmappedModelValueMappingField<int?>();

            return _modelValueMappingFieldStategy.Create<int?>(defaultObject.GetType(), defaultObject);
        }

        /// <summary>
        /// Same lookup as GetMappedModelValueOrDefault, but with no caller default: anything
        /// unresolved becomes an unmapped field.
        /// </summary>
        public IModelValueMappingField<TFieldType> GetMappedModelValue<TFieldType>(string property)
        {
            if (TryGetMappedModelValue(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return _modelValueMappingFieldStategy.Create<TFieldType>(typeof(string), result);

            var defaultMapping = _mappingProviderModel.DefaultMappings?.FirstOrDefault(x => x.PropertyName == property);
            if (defaultMapping == null)
                return new UnmappedModelValueMappingField<TFieldType>();

            var defaultObject = defaultMapping.DefaultMapping(_mappingProviderModel.Model);
            return defaultObject == null
                ? (IModelValueMappingField<TFieldType>)new UnmappedModelValueMappingField<TFieldType>()
                : _modelValueMappingFieldStategy.Create<TFieldType>(defaultObject.GetType(), defaultObject);
        }

        /// <summary>
        /// Returns the raw FindBy text of the selected rule, or defaultSpecification when no rule
        /// supplies one.
        /// </summary>
        public string GetMappedSpecification(string property, string defaultSpecification)
        {
            if (TryGetMappedSpecification(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return result;
            return defaultSpecification;
        }

        /// <summary>
        /// Returns the trimmed comma-separated names from FindBy, or the defaultProperties array
        /// itself.
        /// </summary>
        public IEnumerable<string> GetMappedDynamicQuery(string property, params string[] defaultProperties)
        {
            if (TryGetMappedDynamicQuery(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return result;
            return defaultProperties;
        }

        /// <summary>
        /// Null means that no rule supplied both FindBy and a non-blank DefaultValue.
        /// </summary>
        public string GetMappedDynamicQueryDefaultValue(string property)
        {
            if (TryGetMappedDynamicQueryDefaultValue(_mappingProviderModel.ExternalSystem, _mappingProviderModel.JsonModel, _mappingProviderModel.Mappings, property, out var result))
                return result;
            return null;
        }

        /// <summary>
        /// Dispatches on the FieldType of the first mapping for the property, compared
        /// case-sensitively. "property" and "propertytree" take the int? path, and the as
        /// conversion gives null when that field is not an
        /// IModelValueMappingField&lt;TFieldType&gt;. A missing mapping has a null FieldType and
        /// takes the model-value path.
        /// </summary>
        public IModelValueMappingField<TFieldType> GetMappedValue<TFieldType>(string property)
        {
            var mapping = _mappingProviderModel.Mappings.FirstOrDefault(x => x.Property == property);

            return mapping?.FieldType == "property" || mapping?.FieldType == "propertytree"
                ? GetMappedPropertyValueNo(property) as IModelValueMappingField<TFieldType>
                : GetMappedModelValue<TFieldType>(property);
        }

        /// <summary>
        /// Runs in two passes over the same mappings. The first pass looks for an entry of this
        /// integration whose Value equals, ignoring case, the string at its Property path. For
        /// example, Property "Status" and Value "open" match {"Status":"Open"}. Only if nothing
        /// matches anywhere does the second pass take the first group holding a Default entry.
        /// Either way the mapping's NoValue is returned, not anything from the entry.
        /// </summary>
        private static bool TryGetMappedPropertyValueNo(string syncName, JToken model, IEnumerable<IModelValueMappingDtoResult> valueMappings, string property, out int? no)
        {
            no = null;
            // Deferred query, so it is enumerated again in each pass.
            var mappings = valueMappings.Where(x => x.Property == property);
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    var conditionMatchingMappings = group.Mappings.Where(x => x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            .ToList();

                    // A null Value gives false through ?? false, and a missing token compares
                    // against null, so neither can match.
                    if (conditionMatchingMappings
                        .FirstOrDefault(x => !string.IsNullOrEmpty(x.Property) &&
                        (x.Value?.Equals(model.SelectToken($"$.{x.Property}")?.ToString(), StringComparison.OrdinalIgnoreCase) ?? false)) != null)
                    {
                        no = mapping.NoValue;
                        return true;
                    }
                }
            }

            // Defaults are tried only after every group failed to match a value, so an explicit
            // match in a later group beats a default in an earlier one.
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    if (group.Mappings.Where(x => x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            .ToList()
                            .FirstOrDefault(x => x.Default) != null)
                    {
                        no = mapping.NoValue;
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Picks the first group holding an entry for this integration whose conditions hold. The
        /// chosen entry then yields, in priority order: its TextTemplate, its literal Value, or the
        /// token at its Property path, optionally narrowed by Regex. The first chosen entry decides
        /// the outcome even when it yields nothing, and later groups are not tried.
        /// </summary>
        private static bool TryGetMappedModelValue(string syncName, JToken model, IEnumerable<IModelValueMappingDtoResult> valueMappings, string property, out string result)
        {
            result = null;
            var mappings = valueMappings.Where(x => x.Property == property);
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    // Groups with no entry for this integration are skipped. A group whose entries
                    // all fail their conditions also falls through to the next group, because the
                    // selection below returns null.
                    if (group.Mappings.All(x => !x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }

                    var propertyValueMapping = group.Mappings
                            .FirstOrDefault(x =>
                    {
                        if (!x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            return false;

                        // Conditions compare strings with ==, which is case-sensitive, unlike the
                        // integration check. A missing token gives null, so it equals only a null
                        // condition Value.
                        return x.Conditions == null ||
                        !x.Conditions.Any() ||
                        x.Conditions.All(condition => model.SelectToken($"$.{condition.Property}")?.ToString() == condition.Value);
                    });

                    if (propertyValueMapping != null)
                    {
                        if (!string.IsNullOrEmpty(propertyValueMapping.TextTemplate))
                        {
                            result = propertyValueMapping.TextTemplate;

                            // Each %%path%% placeholder is replaced by the token's string, or by
                            // empty text when the token is missing; the lazy .*? keeps each pair
                            // separate. For example, "Order %%Id%% for %%Customer.Name%%" with Id
                            // 42 and Customer.Name "Ann" becomes "Order 42 for Ann".
                            var textMatches = Regex.Matches(propertyValueMapping.TextTemplate, @"\%\%(?<property>.*?)\%\%");
                            foreach (Match match in textMatches)
                                result = result.Replace($"%%{match.Groups["property"]}%%", model.SelectToken($"$.{match.Groups["property"]}")?.ToString() ?? string.Empty);

                            // Result starts as the non-empty template and Replace never produces
                            // null, so this branch returns true.
                            return result != null;
                        }

                        // A literal value is returned as is, except the text "Mapping", which
                        // falls through to the Property lookup.
                        if (!string.IsNullOrEmpty(propertyValueMapping.Value) && propertyValueMapping.Value != "Mapping")
                        {
                            result = propertyValueMapping.Value;

                            return true;
                        }

                        if (!string.IsNullOrEmpty(propertyValueMapping.Property))
                            result = model.SelectToken($"$.{propertyValueMapping.Property}")?.ToString();

                        // Only capture group 1 is kept. For example, "ABC-123" with pattern
                        // "-(\d+)" gives "123". When nothing matches, Groups[1].Value is empty, so
                        // the method returns true with an empty string.
                        if (!string.IsNullOrEmpty(propertyValueMapping.Regex) && !string.IsNullOrEmpty(result))
                            result = Regex.Match(result, propertyValueMapping.Regex).Groups[1].Value;

                        // A null here, from an empty Property or a missing token, returns false
                        // without trying later groups or mappings.
                        return result != null;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Uses the same entry selection as TryGetMappedModelValue but reads FindBy; "Email, Phone"
        /// becomes ["Email","Phone"]. On a false result the list stays empty.
        /// </summary>
        private static bool TryGetMappedDynamicQuery(string syncName, JToken model, IEnumerable<IModelValueMappingDtoResult> valueMappings, string property, out List<string> result)
        {
            result = new List<string>();
            var mappings = valueMappings.Where(x => x.Property == property);
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    if (group.Mappings.All(x => !x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }

                    var propertyValueMapping = group.Mappings
                            .FirstOrDefault(x =>
                    {
                        if (!x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            return false;

                        return x.Conditions == null ||
                        !x.Conditions.Any() ||
                        x.Conditions.All(condition => model.SelectToken($"$.{condition.Property}")?.ToString() == condition.Value);
                    });

                    if (propertyValueMapping != null)
                    {
                        // An empty FindBy on the chosen entry ends the whole search with false.
                        if (string.IsNullOrEmpty(propertyValueMapping.FindBy))
                            return false;

                        result = propertyValueMapping.FindBy.Split(',')
                            .Select(x => x.Trim())
                            .ToList();
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Yields DefaultValue only when the chosen entry also has a FindBy. A blank or whitespace
        /// DefaultValue counts as absent and ends the search with false.
        /// </summary>
        private static bool TryGetMappedDynamicQueryDefaultValue(string syncName, JToken model, IEnumerable<IModelValueMappingDtoResult> valueMappings, string property, out string result)
        {
            result = null;
            var mappings = valueMappings.Where(x => x.Property == property);
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    if (group.Mappings.All(x => !x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }

                    var propertyValueMapping = group.Mappings
                            .FirstOrDefault(x =>
                    {
                        if (!x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            return false;

                        return x.Conditions == null ||
                        !x.Conditions.Any() ||
                        x.Conditions.All(condition => model.SelectToken($"$.{condition.Property}")?.ToString() == condition.Value);
                    });

                    if (propertyValueMapping != null)
                    {
                        if (string.IsNullOrEmpty(propertyValueMapping.FindBy))
                            return false;

                        if (string.IsNullOrWhiteSpace(propertyValueMapping.DefaultValue))
                            return false;

                        result = propertyValueMapping.DefaultValue;
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Unlike the other Try methods, a group with no condition match falls back to its first
        /// Default entry for this integration. FindBy is returned unsplit, and an empty FindBy ends
        /// the search with false.
        /// </summary>
        private static bool TryGetMappedSpecification(string syncName, JToken model, IEnumerable<IModelValueMappingDtoResult> valueMappings, string property, out string result)
        {
            result = null;
            var mappings = valueMappings.Where(x => x.Property == property);
            foreach (var mapping in mappings)
            {
                foreach (var group in mapping.MappingGroups)
                {
                    if (group.Mappings.All(x => !x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }

                    var propertyValueMapping = group.Mappings
                            .FirstOrDefault(x =>
                    {
                        if (!x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase))
                            return false;

                        return x.Conditions == null ||
                        !x.Conditions.Any() ||
                        x.Conditions.All(condition => model.SelectToken($"$.{condition.Property}")?.ToString() == condition.Value);
                    }) ?? group.Mappings.FirstOrDefault(x => x.Integration.Equals(syncName, StringComparison.OrdinalIgnoreCase) && x.Default);

                    if (propertyValueMapping != null)
                    {
                        if (!string.IsNullOrEmpty(propertyValueMapping.FindBy))
                            result = propertyValueMapping.FindBy;

                        return result != null;
                    }
                }
            }
            return false;
        }
    }
}
