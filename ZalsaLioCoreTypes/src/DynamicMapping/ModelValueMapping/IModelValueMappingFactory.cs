/*
 * Builds an IModelValueMappingProvider for a mapping model from a set of model value mapping
 * results.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping
{
    public interface IModelValueMappingFactory
    {
        IModelValueMappingProvider CreateRoot<TModel>(IDynamicMappingModel<TModel> dynamicMappingRoot, IEnumerable<IModelValueMappingDtoResult> modelValueMappings) where TModel : class;
    }
}
