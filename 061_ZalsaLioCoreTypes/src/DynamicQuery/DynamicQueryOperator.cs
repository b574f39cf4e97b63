namespace ZalsaLio.Core.Types.DynamicQuery
{
    public enum DynamicQueryOperator
    {
        Equals = 0,
        NotEquals = 1,
        LessThan = 2,
        GreaterThan = 3,
        LessOrEqualThan = 4,
        GreaterOrEqualThan = 5
    }
}
