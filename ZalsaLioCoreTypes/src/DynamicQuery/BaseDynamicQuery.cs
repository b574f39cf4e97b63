/*
 * Turns a property name, a stored value and an operator into LINQ predicate expressions.
 * CreateExpression takes a property selector and produces x => x.Prop op value. When the stored
 * value is an array, it builds a list-contains test instead, negated for NotEquals. Values are
 * converted to the property type with Convert.ChangeType after unwrapping Nullable<T>. The
 * property is read by the selector's member name on a fresh parameter, so the selector body must
 * be a direct member access.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Reflection;

namespace ZalsaLio.Core.Types.DynamicQuery
{
    public abstract class BaseDynamicQuery : IDynamicQuery
    {
        /// <summary>
        /// Holds a single value or an array. CreateExpression calls GetType on it, so a null value
        /// throws there.
        /// </summary>
        private readonly object _value;
        private readonly DynamicQueryOperator _operator;

        public string PropertyName { get; }

        protected BaseDynamicQuery(string propertyName, object value, DynamicQueryOperator dynamicQueryOperator = DynamicQueryOperator.Equals)
        {
            PropertyName = propertyName;
            _value = value;
            _operator = dynamicQueryOperator;
        }

        /// <summary>
        /// Uses the same conversion as the expressions, so a null value gives default(T).
        /// </summary>
        public T GetValue<T>()
        {
            return CastValue<T>(_value);
        }

        public Expression<Func<TEntity,bool>> CreateExpression<TEntity,TProperty>(Expression<Func<TEntity, TProperty>> property)
        {
            // Only arrays take the contains path; other enumerables such as List<T> go down the
            // single-value path.
            if (_value.GetType().IsArray)
            {
                return (Expression<Func<TEntity,bool>>)ContainValueExpression(property);
            }

            return (Expression<Func<TEntity, bool>>)SingleValueExpression(property);
        }

        /// <summary>
        /// Builds x =&gt; list.Contains(x.Prop) over a List&lt;TProperty&gt; filled by converting
        /// each array element. Example: values { "1", "2" } with an int property give [1, 2].
        /// NotEquals wraps the call in Not, and every other operator, LessThan included, is treated
        /// as a plain contains.
        /// </summary>
        private LambdaExpression ContainValueExpression<TEntity, TProperty>(Expression<Func<TEntity, TProperty>> property)
        {
            var member = property.Body as MemberExpression;

            var delegateType = typeof(Func<,>).MakeGenericType(typeof(TEntity), typeof(Boolean));
            var p = Expression.Parameter(typeof(TEntity), "x");
            var bodyProp = Expression.Property(p, member.Member.Name);

            // Add is looked up once and invoked per element. An element that cannot be converted
            // makes ChangeType throw here.
            var containValues = Activator.CreateInstance(typeof(List<>).MakeGenericType(typeof(TProperty)));
            var method = containValues.GetType().GetMethod("Add");

            foreach (var containValue in _value as IEnumerable)
            {
                method.Invoke(containValues, new object[] { CastValue<TProperty>(containValue) });
            }

            var propertyType = typeof(List<>).MakeGenericType(typeof(TProperty));
            // Contains is selected by an explicit TProperty parameter so the overload matches the
            // property expression's type.
            var containsMethod = propertyType.GetMethod("Contains", new Type[] { typeof(TProperty) });

            var body = Expression.Call(Expression.Constant(containValues), containsMethod, bodyProp);
            return _operator != DynamicQueryOperator.NotEquals ? 
                Expression.Lambda(delegateType, body, p)
                : Expression.Lambda(delegateType, Expression.Not(body), p);

        }

        /// <summary>
        /// Builds one comparison. The constant is converted to the underlying type and then wrapped
        /// in Expression.Convert to TProperty, so for an int? property the value 5 becomes (int?)5
        /// and both operands share a type. The enum aliases share values with the six cases, so
        /// only undefined numbers reach the throw.
        /// </summary>
        private LambdaExpression SingleValueExpression<TEntity, TProperty>(Expression<Func<TEntity, TProperty>> property)
        {
            var member = property.Body as MemberExpression;

            var delegateType = typeof(Func<,>).MakeGenericType(typeof(TEntity), typeof(Boolean));
            var p = Expression.Parameter(typeof(TEntity), "x");
            var bodyProp = Expression.Property(p, member.Member.Name);
            var convertedValue = Expression.Convert(Expression.Constant(CastValue<TProperty>(_value)), typeof(TProperty));

            BinaryExpression body;
            switch (_operator)
            {
                case DynamicQueryOperator.Equals:
                    body = Expression.Equal(bodyProp, convertedValue);
                    break;
                case DynamicQueryOperator.NotEquals:
                    body = Expression.NotEqual(bodyProp, convertedValue);
                    break;
                case DynamicQueryOperator.LessThan:
                    body = Expression.LessThan(bodyProp, convertedValue);
                    break;
                case DynamicQueryOperator.GreaterThan:
                    body = Expression.GreaterThan(bodyProp, convertedValue);
                    break;
                case DynamicQueryOperator.LessOrEqualThan:
                    body = Expression.LessThanOrEqual(bodyProp, convertedValue);
                    break;
                case DynamicQueryOperator.GreaterOrEqualThan:
                    body = Expression.GreaterThanOrEqual(bodyProp, convertedValue);
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }


            return Expression.Lambda(delegateType, body, p);

        }

        /// <summary>
        /// Nullable&lt;T&gt; is unwrapped because ChangeType cannot target it directly, and the
        /// boxed result still casts to T. Example: "42" for int? becomes 42, then (int?)42. A
        /// failed conversion of a non-null value propagates; only null falls back to default(T).
        /// </summary>
        private static T CastValue<T>(object value)
        {
            try
            {
                var type = typeof(T);
                var underlyingType = IsNullableType(type) ? Nullable.GetUnderlyingType(type) : type;            
                return (T)Convert.ChangeType(value, underlyingType);
            }
            catch when (value == null)
            {
                return default(T);
            }        
        }

        /// <summary>
        /// True only for closed Nullable&lt;T&gt; types, not for reference types.
        /// </summary>
        private static bool IsNullableType(Type type)
        {
            return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>);
        }

    }
}
