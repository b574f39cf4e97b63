/*
 * Builds OData startswith calls on a property. Every overload quotes its value, so int and Guid
 * values are compared as text, as in startswith(Code, '42').
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class StartsWith<TModel> : FilterBase<TModel>
    {
        private StartsWith(string filter) : base(filter)
        {
            
        }

        public static FilterBase<TModel> Value<TMember, TValue>(Expression<Func<TModel, TMember>> nameFunc, TValue value)
            where TValue : class
        {
            // Only this overload escapes single quotes, and a null value gives startswith(Name,
            // '').
            return new StartsWith<TModel>($"startswith({GetName(nameFunc)}, '{EscapeValue(value)}')");
        }
        
        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, int value)
        {
            return new StartsWith<TModel>($"startswith({GetName(nameFunc)}, '{value}')");
        }
        
        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, Guid value)
        {
            return new StartsWith<TModel>($"startswith({GetName(nameFunc)}, '{value}')");
        }
    }
}
