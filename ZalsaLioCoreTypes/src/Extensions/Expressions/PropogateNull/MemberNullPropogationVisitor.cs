/*
 * Rewrites an expression tree so that member reads and instance calls on a class or Nullable<T>
 * target become conditionals yielding a default or null when that target is null. Static members,
 * and targets of other value types, go to the base visitor unchanged. The PropogateNull extension
 * runs this visitor and coalesces the result back to the lambda's type.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.Types.Extensions.Expressions.PropogateNull
{
    public class MemberNullPropogationVisitor : ExpressionVisitor
    {
        /// <summary>
        /// Returns a == null ? default(member type) : a.B. The null test uses the visited target,
        /// so in a.B.C a null a also selects the default branch.
        /// </summary>
        protected override Expression VisitMember(MemberExpression node)
        {
            if (node.Expression == null || !IsNullable(node.Expression.Type))
            {
                return base.VisitMember(node);
            }

            var expr = Visit(node.Expression);
            var isNullTest = Expression.Equal(expr, Expression.Constant(null, expr.Type));
            var nullableResultExpression = Expression.MakeMemberAccess(expr, node.Member);
            var nullResult = Expression.Default(node.Type);
            return Expression.Condition(isNullTest, nullResult, node);
        }

        /// <summary>
        /// Calls get a nullable result type. For a call returning int, the null branch is a null
        /// int? and the call itself is converted to int?, so x.GetHashCode() on a null x yields
        /// null instead of 0.
        /// </summary>
        protected override Expression VisitMethodCall(MethodCallExpression node)
        {
            if (node.Object == null || !IsNullable(node.Object.Type))
            {
                return base.VisitMethodCall(node);
            }

            var expr = Visit(node.Object);
            var isNullTest = Expression.Equal(expr, Expression.Constant(null, expr.Type));
            var nullableResultExpression = Expression.Call(expr, node.Method, node.Arguments);
            var nullResult = Expression.Constant(null, MakeNullable(node.Type));
            return Expression.Condition(isNullTest, nullResult, node.Type == nullResult.Type ? (Expression)node : Expression.Convert(node, nullResult.Type));
        }

        /// <summary>
        /// Reference types and Nullable&lt;T&gt; are returned unchanged, and other value types are
        /// wrapped, so int becomes int?.
        /// </summary>
        private static Type MakeNullable(Type type)
        {
            if (IsNullable(type))
            {
                return type;
            }

            return typeof(Nullable<>).MakeGenericType(new[] { type });
        }

        /// <summary>
        /// Counts classes and Nullable&lt;T&gt; as able to hold null. Interface types are not
        /// classes, so members reached through an interface-typed target are not guarded.
        /// </summary>
        private static bool IsNullable(Type type)
        {
            return type.IsClass || (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>));
        }
    }
}
