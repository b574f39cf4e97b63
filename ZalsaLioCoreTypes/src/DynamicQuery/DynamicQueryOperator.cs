/*
 * The first six names are the operators; every later name is an alias sharing one of those values,
 * so code that switches on the six covers them all.
 */
namespace ZalsaLio.Core.Types.DynamicQuery
{
    public enum DynamicQueryOperator
    {
        Equals = 0,
        NotEquals = 1,
        LessThan = 2,
        GreaterThan = 3,
        LessOrEqualThan = 4,
        GreaterOrEqualThan = 5,
        Equal = Equals,
        EqualTo = Equals,
        IsEqual = Equals,
        IsGreaterThan = GreaterThan,
        GreaterOrEqualTo = GreaterOrEqualThan,
        GreaterThanOrEqual = GreaterOrEqualThan,
        GTEq = GreaterOrEqualThan
    }
}
