/*
 * Base class for the filter fragment classes. It holds the finished OData text and provides the
 * helpers that the derived factories use to read the property name and escape quoted values.
 */
using System;
using System.Linq.Expressions;
using System.Reflection;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public abstract class FilterBase<TModel> : IFilterExpression<TModel>
    {
        public string Filter { get; }

        protected FilterBase(string filter)
        {
            Filter = filter;
        }

        protected static string GetName<TMember>(Expression<Func<TModel, TMember>> nameFunc)
        {
            // The lambda must be a direct property access such as x => x.Name. A field, method
            // call or converted expression throws ArgumentException, and a nested x => x.A.B
            // yields only B.
            return (
                       (nameFunc.Body as MemberExpression ??
                        throw new ArgumentException("Expression does not refer to a member.", nameof(nameFunc))).Member as
                       PropertyInfo ??
                       throw new ArgumentException("Expression does not refer to a property.", nameof(nameFunc))
                   ).Name;
        }

        protected static string EscapeValue(object value)
        {
            return value?.ToString()?.Replace("'", "''");
        }
    }
}
