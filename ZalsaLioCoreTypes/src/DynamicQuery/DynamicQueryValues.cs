/*
 * Read-only view over a string array whose typed conversions are recomputed on each access.
 * AsNullableIntegers keeps one entry per string. AsIntegers and AsDateTimes drop entries whose
 * conversion returns null, so they can be shorter than AsStrings and their positions no longer
 * line up.
 */
using System;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System.Linq;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;

namespace ZalsaLio.Core.Types.DynamicQuery
{
    internal class DynamicQueryValues : IDynamicQueryValues
    {
        public string[] AsStrings { get; }
        public int[] AsIntegers
        {
            get
            {
                return AsNullableIntegers.Where(x => x.HasValue).Select(x => x.Value).ToArray();
            }
        }
        public int?[] AsNullableIntegers
        {
            get
            {
                return AsStrings.Select(x => x.ToNullableInt()).ToArray();
            }
        }
        public DateTime[] AsDateTimes
        {
            get
            {
                return AsStrings.Select(x => x.ToNullableDateTime()).Where(x => x.HasValue).Select(x => x.Value).ToArray();
            }
        }


        public DynamicQueryValues(string[] values)
        {
            AsStrings = values;
        }
    }
}
