/*
 * Adds a SqlDataReader extension that reads a column by name and casts it to T, returning default
 * for DBNull or when anything throws, such as an unknown column name.
 */
using System;
using System.Data.SqlClient;

namespace ZalsaLio.Infrastructure.Extensions.SqlDataReader;

public static class SqlDataReaderGetValue
{
    private static bool IsNullable(Type type)
    {
        return Nullable.GetUnderlyingType(type) != null;
    }

    public static T GetFieldValue<T>(this System.Data.SqlClient.SqlDataReader reader, string columnName)
    {
        try
        {
            object val = reader[columnName];
            if (!(val is DBNull))
            {
                // This is an unboxing cast, so an int column read as long throws and gives
                // default.
                return (T)val;
            }
        }
        catch (Exception)
        {
        }

        return default!;
    }
}
