/*
 * Truncates a date-time to midnight of the same day; the nullable overload maps null to null.
 */
namespace ZalsaLio.Core.Types.Extensions.DateTime.RemoveTimeStamp
{
    public static class DateTimeRemoveTimeStamp
    {
        /// <summary>
        /// The result is built from year, month and day alone, so it always has
        /// DateTimeKind.Unspecified and a UTC input loses its kind.
        /// </summary>
        public static System.DateTime RemoveTimeStamp(this System.DateTime dtm)
        {
            return new System.DateTime(dtm.Year, dtm.Month, dtm.Day);
        }

        public static System.DateTime? RemoveTimeStamp(this System.DateTime? dtm)
        {
            if (dtm == null)
            {
                return null;
            }

            return new System.DateTime(dtm.Value.Year, dtm.Value.Month, dtm.Value.Day);
        }
    }
}
