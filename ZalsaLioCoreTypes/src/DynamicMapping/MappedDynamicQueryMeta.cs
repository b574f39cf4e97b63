/*
 * Holds the settings of one mapped dynamic query: a mapped property, a default property and a list
 * of required properties. Outside this assembly, instances come from Create, which gives a fresh
 * builder to the caller's action and then builds from it.
 */
using System.Collections.Generic;
using Ardalis.GuardClauses;

namespace ZalsaLio.Core.Types.DynamicMapping
{
    public class MappedDynamicQueryMeta
    {
        public string MappedPropery { get; internal set; }
        public string DefaultProperty { get; internal set; }
        public IEnumerable<string> RequierdProperties { get; internal set; }

        internal MappedDynamicQueryMeta(string mappedPropery, string defaultProperty, IEnumerable<string> requierdProperties)
        {
            // A Create action that never sets the mapped or default property fails here. The
            // required list is not checked, but through the builder it is never null, at worst
            // empty.
            Guard.Against.Null(mappedPropery, nameof(mappedPropery));
            Guard.Against.Null(defaultProperty, nameof(defaultProperty));

            MappedPropery = mappedPropery;
            DefaultProperty = defaultProperty;
            RequierdProperties = requierdProperties;
        }

        public static MappedDynamicQueryMeta Create(System.Action<MappedDynamicQueryMetaBuilder> config)
        {
            var builder = new MappedDynamicQueryMetaBuilder();
            config.Invoke(builder);
            return builder.Build();
        }
    }
}
