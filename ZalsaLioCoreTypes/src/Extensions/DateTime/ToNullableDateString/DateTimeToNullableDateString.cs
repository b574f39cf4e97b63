/*
 * Formats a nullable date as yyyy-MM-dd with the invariant culture, drops the time part and passes
 * null through as null.
 */
using System.Globalization;

namespace ZalsaLio.Core.Types.Extensions.DateTime.ToNullableDateString
{
    public static class DateTimeToNullableDateString
    {
        public static string ToNullableDateString(this System.DateTime? dtm)
        {
            return dtm?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }
    }
}
