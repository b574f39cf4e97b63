/*
 * Builds OData eq comparisons between a property and a single value. The overload picked by the
 * value's type decides how the literal is written: quoted, bare, or as a boolean keyword.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class Equals<TModel> : FilterBase<TModel>
    {
        private Equals(string filter) : base(filter)
        {
            
        }

        public static FilterBase<TModel> Value<TMember, TValue>(Expression<Func<TModel, TMember>> nameFunc, TValue value)
            where TValue : class
        {
            // Reference-type values are quoted with single quotes doubled, so it's becomes
            // 'it''s', and a null value gives ''.
            return new Equals<TModel>($"{GetName(nameFunc)} eq '{EscapeValue(value)}'");
        }

        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, int value)
        {
            return new Equals<TModel>($"{GetName(nameFunc)} eq {value}");
        }
        
        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, bool value)
        {
            // Booleans are written as lowercase true or false because bool.ToString would give
            // True or False.
            return new Equals<TModel>($"{GetName(nameFunc)} eq {(value ? "true" : "false")}");
        }
        
        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, Guid value)
        {
            return new Equals<TModel>($"{GetName(nameFunc)} eq {value}");
        }
    }
}
