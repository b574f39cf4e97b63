/*
 * Picks the first factory, in array order, whose AppliesTo accepts the requested field type and
 * the value's type, and lets it build the field. When no factory applies, or the chosen one
 * returns null, an unmapped field is returned.
 */
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMappingField;
using ZalsaLio.Core.Types.ModelValueMapping;
using System;
using System.Linq;

namespace ZalsaLio.Core.SharedKernel.Mapping.ModelValueMappingField
{
    public class ModelValueMappingFieldStategy : IModelValueMappingFieldStategy
    {
        /// <summary>
        /// Order matters: an earlier factory wins over a later one that also applies.
        /// </summary>
        private readonly IModelValueMappingFieldFactory[] _factories;

        public ModelValueMappingFieldStategy(IModelValueMappingFieldFactory[] factories)
        {
            _factories = factories;
        }

        public IModelValueMappingField<TFieldType> Create<TFieldType>(Type valueType, object value)
        {
            return _factories.FirstOrDefault(x => x.AppliesTo(typeof(TFieldType), valueType))?.Create<TFieldType>(value) ??
                new Providers.UnmappedModelValueMappingField<TFieldType>();
        }
    }
}
