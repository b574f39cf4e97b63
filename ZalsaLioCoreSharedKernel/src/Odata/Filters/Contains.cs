/*
 * Builds OData "in" fragments that match a property against a list of values, such as Name in
 * ('a','b'). Reference-type values are quoted, with embedded single quotes doubled, while int and
 * Guid values are written bare.
 */
using System;
using System.Linq;
using System.Linq.Expressions;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class Contains<TModel> : FilterBase<TModel>
    {
        private Contains(string filter) : base(filter)
        {
        }

        public static FilterBase<TModel> Value<TMember, TValue>(Expression<Func<TModel, TMember>> nameFunc, params TValue[] value)
            where TValue : class
        {
            // A value whose ToString is null, or a null value, is written as '' here, and an empty
            // array gives Name in ().
            return new Contains<TModel>(GetName(nameFunc) + $" in ({string.Join(",", value.Select(v => $"'{EscapeValue(v)}'"))})");
        }

        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, params int[] value)
        {
            return new Contains<TModel>(GetName(nameFunc) + $" in ({string.Join(",", value)})");
        }
        
        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, params Guid[] value)
        {
            return new Contains<TModel>(GetName(nameFunc) + $" in ({string.Join(",", value)})");
        }
    }
}
