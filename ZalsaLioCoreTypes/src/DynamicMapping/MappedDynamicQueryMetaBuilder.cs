/*
 * Fluent builder that collects the parts of a MappedDynamicQueryMeta. Each setter returns the
 * builder so calls can be chained inside the action passed to MappedDynamicQueryMeta.Create.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Types.DynamicMapping
{
    public class MappedDynamicQueryMetaBuilder
    {
        private string _mappedProperty;
        /// <summary>
        /// Starts empty and keeps duplicate names. Build passes this same list instance to the
        /// result.
        /// </summary>
        private readonly IList<string> _requierdProperties;
        private string _defaultProperty;

        public MappedDynamicQueryMetaBuilder()
        {
            _requierdProperties = new List<string>();
        }

        public MappedDynamicQueryMetaBuilder SetMappedPropery(string property)
        {
            // Calling a setter again overwrites the earlier value.
            _mappedProperty = property;
            return this;
        }

        public MappedDynamicQueryMetaBuilder SetDefaultProperty(string property)
        {
            _defaultProperty = property;
            return this;

        }

        public MappedDynamicQueryMetaBuilder AddRequierdPropery(string property)
        {
            _requierdProperties.Add(property);
            return this;
        }

        /// <summary>
        /// Both single properties must be set by now, or the constructor's null guards throw.
        /// </summary>
        internal MappedDynamicQueryMeta Build()
        {
            return new MappedDynamicQueryMeta(_mappedProperty, _defaultProperty, _requierdProperties);
        }
    }
}
