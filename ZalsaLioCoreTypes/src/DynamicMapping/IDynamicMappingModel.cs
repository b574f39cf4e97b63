/*
 * Describes a model mapped for a named external system, plus per-property default values computed
 * from that model.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.Core.Types.DynamicMapping
{
    public interface IDynamicMappingModel<TModel> where TModel : class
    {
        TModel Model { get; }
        string ExternalSystem { get; }
        IEnumerable<IDymanicMappingDefaultValue<TModel>> DefaultMappings { get; }
    }
}
