/*
 * Builds a model value mapping provider for a root model. CreateRoot wraps the dynamic mapping
 * root and the mapping DTO results in a provider model, then passes that model to a new provider
 * along with the field strategy that was injected once in the constructor.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMapping
{
    public class ModelValueMappingFactory : IModelValueMappingFactory
    {
        private readonly IModelValueMappingFieldStategy _modelValueMappingFieldStategy;

        public ModelValueMappingFactory(IModelValueMappingFieldStategy modelValueMappingFieldStategy)
        {
            _modelValueMappingFieldStategy = modelValueMappingFieldStategy;
        }
        
        /// <summary>
        /// Each call returns a new provider and provider model, while every provider shares the
        /// same field strategy instance.
        /// </summary>
        public IModelValueMappingProvider CreateRoot<TModel>(IDynamicMappingModel<TModel> dynamicMappingRoot
            , IEnumerable<IModelValueMappingDtoResult> modelValueMappings) where TModel : class
        {
            var providerModel = new ModelValueMappingProviderModel<TModel>(dynamicMappingRoot, modelValueMappings);

            return new ModelValueMappingProvider<TModel>(_modelValueMappingFieldStategy, providerModel);
        }
    }
}
