/*
 * Adds extension methods on DbDataReader that look columns up by name and read typed values, plus
 * a helper that maps every remaining row of a reader into a list. Each per-column getter resolves
 * the name to an ordinal on every call. The Nullable variants check for a database null first and
 * return null instead of reading, while the plain ones expect a value to be present. Enums are
 * stored as integers and turned into the enum type by parsing the integer's text.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs
{
    public static class Extensions
    {
        /// <summary>
        /// Consumes the reader forward-only: each ReadAsync that returns true advances one row and
        /// the selector maps that current row. A reader with no rows yields an empty list, and the
        /// reader is exhausted afterwards. The token is passed to every read, so a cancel takes
        /// effect between rows.
        /// </summary>
        public static async Task<List<T>> Select<T>(this DbDataReader reader, Func<DbDataReader, T> selector, CancellationToken cancellationToken)
        {
            List<T> result = new List<T>();
            while (await reader.ReadAsync(cancellationToken).ConfigureAwait(false))
                result.Add(selector(reader));
            return result;
        }

        public static string GetString(this DbDataReader reader, string columnName)
        {
            return reader.GetString(reader.GetOrdinal(columnName));
        }

        public static float GetFloat(this DbDataReader reader, string columnName)
        {
            return reader.GetFloat(reader.GetOrdinal(columnName));
        }

        public static double GetDouble(this DbDataReader reader, string columnName)
        {
            return reader.GetDouble(reader.GetOrdinal(columnName));
        }

        public static int GetInt32(this DbDataReader reader, string columnName)
        {
            return reader.GetInt32(reader.GetOrdinal(columnName));
        }

        public static DateTime GetDateTime<T>(this DbDataReader reader, string columnName)
        {
            return reader.GetDateTime(reader.GetOrdinal(columnName));
        }

        public static T GetEnum<T>(this DbDataReader reader, string columnName) where T : struct
        {
            // Reads the column as an int and parses its decimal text, so 3 becomes "3" and then
            // the member whose value is 3. A number with no matching member still parses to that
            // numeric value.
            return (T)Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), ignoreCase: true);
        }

        public static float? GetNullableFloat(this DbDataReader reader, string columnName)
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(float?) : reader.GetFloat(ordinal);
        }

        public static double? GetNullableDouble(this DbDataReader reader, string columnName)
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(double?) : reader.GetDouble(ordinal);
        }

        public static int? GetNullableInt32(this DbDataReader reader, string columnName)
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(int?) : reader.GetInt32(ordinal);
        }

        public static string GetNullableString(this DbDataReader reader, string columnName)
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(string) : reader.GetString(ordinal);
        }

        public static DateTime? GetNullableDateTime(this DbDataReader reader, string columnName)
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(DateTime?) : reader.GetDateTime(ordinal);
        }

        public static T? GetNullableEnum<T>(this DbDataReader reader, string columnName) where T : struct
        {
            int ordinal = reader.GetOrdinal(columnName);
            return reader.IsDBNull(ordinal) ? default(T?) : (T)Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), ignoreCase: true);
        }
    }
}
