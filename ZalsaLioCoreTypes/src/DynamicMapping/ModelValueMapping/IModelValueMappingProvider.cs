/*
 * Looks up mapped values by property name and returns either typed IModelValueMappingField results
 * or plain strings. Several members also take defaults: a default value, a default specification,
 * or default property names given through params, which may be empty.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping
{
    public interface IModelValueMappingProvider
    {
        IModelValueMappingField<int?> GetMappedPropertyValueNo(string property);
        IModelValueMappingField<TFieldType> GetMappedModelValue<TFieldType>(string property);
        IModelValueMappingField<TFieldType> GetMappedModelValueOrDefault<TFieldType,TValue>(string property, TValue defaultValue);
        string GetMappedSpecification(string property, string defaultSpecification);
        IEnumerable<string> GetMappedDynamicQuery(string property, params string[] defaultProperties);
        string GetMappedDynamicQueryDefaultValue(string property);
        IModelValueMappingField<TFieldType> GetMappedValue<TFieldType>(string property);
    }
}
