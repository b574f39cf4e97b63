/*
 * Reads a column by name as T, returning default(T) when the value is DBNull or when the lookup or
 * cast throws.
 */
using System;
using System.Data.SqlClient;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public static class SqlDataReaderGetValue
    {
        private static bool IsNullable(Type type)
        {
            return System.Nullable.GetUnderlyingType(type) != null;
        }

        public static T GetFieldValue<T>(this SqlDataReader reader, string columnName)
        {
            try
            {
                var value = reader[columnName];

                if (!(value is DBNull))
                {
                    // This unboxes, so the types must match exactly: an int column read as long
                    // throws, is caught, and yields 0.
                    return (T)value;
                }
            }
            catch (Exception)
            {
            }

            return default(T);
        }
    }
}
