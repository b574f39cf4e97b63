/*
 * Name-based column getters for DbDataReader, used for the index-rebuild results. The nullable
 * variants return null for a database NULL instead of reading the value.
 */
using System.Data.Common;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.RebuildIndexes
{
    internal static class DbDataReaderExtensions
    {
        /// <summary>
        /// These getters resolve the ordinal on every call and expect a value that is not NULL.
        /// </summary>
        public static string  GetString          (this DbDataReader reader, string columnName) => reader.GetString  (reader.GetOrdinal(columnName    ));
        public static float   GetFloat           (this DbDataReader reader, string columnName) => reader.GetFloat   (reader.GetOrdinal(columnName    ));
        public static double  GetDouble          (this DbDataReader reader, string columnName) => reader.GetDouble  (reader.GetOrdinal(columnName    ));
        public static int     GetInt32           (this DbDataReader reader, string columnName) => reader.GetInt32   (reader.GetOrdinal(columnName    ));

        /// <summary>
        /// IsDBNull is checked on the ordinal first, so a NULL column yields null. An unknown
        /// column name still throws from GetOrdinal.
        /// </summary>
        public static float?  GetNullableFloat   (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetFloat  (ordinal) : (float?)null;   }
        public static double? GetNullableDouble  (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetDouble (ordinal) : (double?)null;  }
        public static int?    GetNullableInt32   (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetInt32  (ordinal) : (int?)null;     }
        public static string  GetNullableString  (this DbDataReader reader, string columnName) { var ordinal = reader.GetOrdinal(columnName);  return !reader.IsDBNull(ordinal) ? reader.GetString (ordinal) : (string)null;    }
    }
}
