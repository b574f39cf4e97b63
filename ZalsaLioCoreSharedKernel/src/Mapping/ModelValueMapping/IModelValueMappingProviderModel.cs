/*
 * Read-only bundle for mapping values onto a model T, where T must be a reference type: the
 * external system name, mapping results, default mappings, the source as a Json.NET JToken, and
 * the typed model.
 */
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using System.Collections.Generic;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMapping
{
    public interface IModelValueMappingProviderModel<T> where T : class
    {
        string ExternalSystem { get;}
        IEnumerable<IModelValueMappingDtoResult> Mappings { get;}
        IEnumerable<IDymanicMappingDefaultValue<T>> DefaultMappings { get;}
        JToken JsonModel { get; }
        T Model { get; }
    }
}
