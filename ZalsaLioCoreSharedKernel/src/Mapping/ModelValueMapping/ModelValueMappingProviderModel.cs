/*
 * Holds, from construction on, everything the provider reads for one model: the external system
 * name, the mapping rules, the default-mapping delegates, the typed model and a JSON view of it.
 */
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using System.Collections.Generic;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMapping
{
    public class ModelValueMappingProviderModel<TModel> : IModelValueMappingProviderModel<TModel> where TModel : class
    {
        public string ExternalSystem { get; }
        public IEnumerable<IModelValueMappingDtoResult> Mappings { get; }
        public IEnumerable<IDymanicMappingDefaultValue<TModel>> DefaultMappings { get; }

        public JToken JsonModel { get; }
        public TModel Model { get; }

        public ModelValueMappingProviderModel(IDynamicMappingModel<TModel> dynamicMappingRootModel, IEnumerable<IModelValueMappingDtoResult> mappings)
        {
            ExternalSystem = dynamicMappingRootModel.ExternalSystem;
            Mappings = mappings;
            DefaultMappings = dynamicMappingRootModel.DefaultMappings;

            // The JSON is built once here, so later changes to the model object are not seen by
            // path lookups. Model keeps the same reference, so default delegates see the live
            // object.
            JsonModel = JToken.FromObject(dynamicMappingRootModel.Model);
            Model = dynamicMappingRootModel.Model;
        }
    }
}
