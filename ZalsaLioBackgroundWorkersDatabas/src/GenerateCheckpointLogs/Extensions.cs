/*
 * Extension methods that read DbDataReader columns by name instead of by ordinal. Select drains a
 * reader asynchronously into a list by applying a row selector to each row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GenerateCheckpointLogs
{
    internal static class Extensions
    {
        /// <summary>
        /// Reads until ReadAsync returns false, so the reader is exhausted afterwards. The same
        /// reader object is passed for every row, so the selector must copy values out of the
        /// current row. An empty result set gives an empty list, not null.
        /// </summary>
        public static async Task<List<T>> Select<T>(this DbDataReader reader, System.Func<DbDataReader, T> selector)
        {
            var result = new List<T>();

            while (await reader.ReadAsync().ConfigureAwait(false))
            {
                result.Add(selector(reader));
            }

            return result;
        }

        /// <summary>
        /// Each getter calls GetOrdinal on every use, so an unknown column name throws at read
        /// time. These non-nullable getters are for columns that are not NULL; nullable columns
        /// need the variants below.
        /// </summary>
        public static string   GetString       (this DbDataReader reader, string columnName) => reader.GetString   (reader.GetOrdinal(columnName    ));
        public static float    GetFloat        (this DbDataReader reader, string columnName) => reader.GetFloat    (reader.GetOrdinal(columnName    ));
        public static double   GetDouble       (this DbDataReader reader, string columnName) => reader.GetDouble   (reader.GetOrdinal(columnName    ));
        public static int      GetInt32        (this DbDataReader reader, string columnName) => reader.GetInt32    (reader.GetOrdinal(columnName    ));
        public static DateTime GetDateTime<T>  (this DbDataReader reader, string columnName) => reader.GetDateTime (reader.GetOrdinal(columnName    ));
        /// <summary>
        /// Reads the column as an int and parses its decimal text as T. Enum.Parse also accepts
        /// numbers that T does not define, so 7 becomes (T)7 without an error.
        /// </summary>
        public static T        GetEnum<T>      (this DbDataReader reader, string columnName) where T : struct      => (T)System.Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), ignoreCase: true);

        /// <summary>
        /// The nullable variants check IsDBNull first and return null for a database NULL;
        /// otherwise they read the value as the non-nullable getters do.
        /// </summary>
        public static float?    GetNullableFloat    (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetFloat   (ordinal) : (float?   )null; }
        public static double?   GetNullableDouble   (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetDouble  (ordinal) : (double?  )null; }
        public static int?      GetNullableInt32    (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetInt32   (ordinal) : (int?     )null; }
        public static string    GetNullableString   (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetString  (ordinal) : (string   )null; }
        public static DateTime? GetNullableDateTime (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetDateTime(ordinal) : (DateTime?)null; }
        /// <summary>
        /// Same int-to-enum conversion as GetEnum, giving null for a database NULL.
        /// </summary>
        public static T?        GetNullableEnum<T>  (this DbDataReader reader, string columnName) where T : struct { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? (T)System.Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), ignoreCase: true) : (T?)null; }
    }
}
