using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.Types.Extensions.Expressions.PropogateNull
{
    public static class ExpressionPropogateNull
    {
        public static Expression PropogateNull(this Expression expression)
        {
            return new MemberNullPropogationVisitor().Visit(expression);
        }

        public static Func<T> PropogateNull<T>(this Expression<Func<T>> expression)
        {
            var defaultValue = Expression.Constant(default(T));

            var propogatedExpression = expression.Body.PropogateNull();

            // Ensure that the returned Expression is of the correct type
            // or has a default value in the event that we stub out
            // the expressions to be null. 
            if (propogatedExpression.Type != typeof(T))
            {
                propogatedExpression = Expression.Coalesce(propogatedExpression, defaultValue);
            }

            return Expression.Lambda<Func<T>>(propogatedExpression, expression.Parameters).Compile();
        }
    }
}
