/*
 * Builds an OData fragment that matches a property against any of several values. It writes one eq
 * comparison per value, joins them with or, and wraps the whole in parentheses so it stays grouped
 * when ODataFilter chains it with other fragments.
 */
using System;
using System.Linq;
using System.Linq.Expressions;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class ContainsAny<TModel> : FilterBase<TModel>
    {
        private ContainsAny(string filter) : base(filter)
        {
        }

        public static FilterBase<TModel> Value<TMember, TValue>(Expression<Func<TModel, TMember>> nameFunc, params TValue[] value)
            where TValue : class
        {
            // For Status with values a and b this gives (Status eq 'a' or Status eq 'b'), and an
            // empty array gives ().
            return new ContainsAny<TModel>($"({string.Join(" or ", value.Select(v => $"{GetName(nameFunc)} eq '{EscapeValue(v)}'"))})");
        }

        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, params int[] value)
        {
            return new ContainsAny<TModel>($"({string.Join(" or ", value.Select(v => string.Format("{0} eq {1}", GetName(nameFunc), v)))})");
        }

        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, params Guid[] value)
        {
            return new ContainsAny<TModel>($"({string.Join(" or ", value.Select(v => string.Format("{0} eq {1}", GetName(nameFunc), v)))})");
        }
    }
}
