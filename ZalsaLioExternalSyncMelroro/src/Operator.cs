/*
 * Comparison operators: equality, inequality and strict or inclusive ordering bounds.
 */
namespace ZalsaLio.ExternalSync.Melroro
{
    public enum Operator
    {
        Equals,
        NotEquals,
        LessThan,
        GreaterThan,
        LessOrEqualThan,
        GreaterOrEqualThan
    }
}
