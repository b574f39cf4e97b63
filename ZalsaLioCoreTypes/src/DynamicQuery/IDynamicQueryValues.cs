/*
 * String query values with integer, nullable integer and date views of them.
 */
using System;

namespace ZalsaLio.Core.Types.DynamicQuery
{
    public interface IDynamicQueryValues
    {
        string[] AsStrings { get; }
        int[] AsIntegers { get; }
        int?[] AsNullableIntegers { get; }
        DateTime[] AsDateTimes { get; }

    }
}
