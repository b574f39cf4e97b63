using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Repository
{
    /// <summary>
    /// Some common extension methods to make query the database easier.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Execute sql statement with no data return.
        /// </summary>
        /// <param name="connection">An open SQL connection.</param>
        /// <param name="sql">An ANSI SQL statement.</param>
        /// <param name="cancellationToken"></param>
        /// <returns>The number of rows affected by the sql statement.</returns>
        public static async Task<int> ExecuteNonQuery(this SqlConnection connection, string sql, CancellationToken cancellationToken)
        {
            // The connection must already be open; this method never opens or closes it.
            var command = new SqlCommand(sql, connection);
            return await command.ExecuteNonQueryAsync(cancellationToken);
        }

        /// <summary>
        /// Executes sql statement with single value data return.
        /// </summary>
        /// <typeparam name="T">The type of the sql statement projection.</typeparam>
        /// <param name="connection">An open SQL connection.</param>
        /// <param name="sql">An ANSI SQL statement.</param>
        /// <param name="cancellationToken"></param>
        /// <returns>Single value data return.</returns>
        public static async Task<T> ExecuteScalar<T>(this SqlConnection connection, string sql, CancellationToken cancellationToken)
        {
            var command = new SqlCommand(sql, connection);
            // ExecuteScalarAsync gives null when the query returns no row, which is turned into
            // default(T) below.
            var result = await command.ExecuteScalarAsync(cancellationToken);
            // This is an unboxing cast, so T must be the exact CLR type of the column: an int
            // column read as ExecuteScalar<long> throws InvalidCastException.
            return result != null && result != DBNull.Value ? (T)result : default;
        }

        /// <summary>
        /// Executes sql statement with collection of values from database as a result.
        /// </summary>
        /// <typeparam name="T">The type of the sql statement projection.</typeparam>
        /// <param name="connection">An open SQL connection.</param>
        /// <param name="sql">An ANSI SQL statement.</param>
        /// <param name="selector">A method to convert database data into object of the type.</param>
        /// <param name="cancellationToken"></param>
        /// <returns>Collection of sql result set of objects projected into a type.</returns>
        public static async Task<List<T>> ExecuteSelect<T>(
            this SqlConnection connection, string sql, Func<DbDataReader, T> selector, CancellationToken cancellationToken)
        {
            var command = new SqlCommand(sql, connection);
            // The reader is disposed before the method returns, so every row is copied into the
            // list first.
            using (var reader = await command.ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                return await reader.Select(selector, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Converts a <paramref name="reader"/> result set data into a collection of objects.
        /// </summary>
        /// <typeparam name="T">Type of function result object.</typeparam>
        /// <param name="reader">Database command result set.</param>
        /// <param name="selector">A method to convert database data into object of the type.</param>
        /// <param name="cancellationToken"></param>
        /// <returns>Collection of objects projected from result set.</returns>
        public static async Task<List<T>> Select<T>(this DbDataReader reader, Func<DbDataReader, T> selector, CancellationToken cancellationToken)
        {
            // Every row is buffered in memory; an empty result set gives an empty list, never
            // null.
            var result = new List<T>();
            while (await reader.ReadAsync(cancellationToken).ConfigureAwait(false))
            {
                // The selector runs once per row while the reader sits on that row; it must copy
                // values out and not keep the reader.
                result.Add(selector(reader));
            }

            return result;
        }

        // Wrappers to DbDataReader members.
        public static string GetString(this DbDataReader reader, string columnName) => reader.GetString(reader.GetOrdinal(columnName));

        /// <summary>
        /// SqlClient maps SQL real to float and SQL float to double, so a SQL float column must be
        /// read with GetDouble.
        /// </summary>
        public static float GetFloat(this DbDataReader reader, string columnName) => reader.GetFloat(reader.GetOrdinal(columnName));

        public static double GetDouble(this DbDataReader reader, string columnName) => reader.GetDouble(reader.GetOrdinal(columnName));

        /// <summary>
        /// These wrappers throw when the column holds NULL, and GetOrdinal throws when the name is
        /// not in the result set; use the nullable variants for columns that allow NULL.
        /// </summary>
        public static int GetInt32(this DbDataReader reader, string columnName) => reader.GetInt32(reader.GetOrdinal(columnName));

        public static DateTime GetDateTime<T>(this DbDataReader reader, string columnName) => reader.GetDateTime(reader.GetOrdinal(columnName));

        /// <summary>
        /// Clarion convention use int32 values to store enumeration values.
        /// </summary>
        /// <typeparam name="T">Enum type to be converted to.</typeparam>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Enum type.</returns>
        public static T GetEnum<T>(this DbDataReader reader, string columnName)
            where T : struct => (T)Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), true);

        /// <summary>
        /// Nullable type wrapper for null-able values handling in Melroro' Clarion database.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Nullable float type.</returns>
        public static float? GetNullableFloat(this DbDataReader reader, string columnName)
        {
            // IsDBNull has to be checked first because GetFloat throws on a NULL column.
            var columnOrd = reader.GetOrdinal(columnName);
            return reader.IsDBNull(columnOrd) ? (float?)null : reader.GetFloat(columnOrd);
        }

        /// <summary>
        /// Nullable type wrapper for null-able values handling in Melroro' Clarion database.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Nullable double type.</returns>
        public static double? GetNullableDouble(this DbDataReader reader, string columnName)
        {
            var columnOrd = reader.GetOrdinal(columnName);
            return reader.IsDBNull(columnOrd) ? (double?)null : reader.GetDouble(columnOrd);
        }

        /// <summary>
        /// Nullable type wrapper for null-able values handling in Melroro' Clarion database.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Nullable int32 type.</returns>
        public static int? GetNullableInt32(this DbDataReader reader, string columnName)
        {
            var columnOrd = reader.GetOrdinal(columnName);
            return reader.IsDBNull(columnOrd) ? (int?)null : reader.GetInt32(columnOrd);
        }

        /// <summary>
        /// Nullable type wrapper for null-able values handling in Melroro' Clarion database.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Nullable string type.</returns>
        public static string GetNullableString(this DbDataReader reader, string columnName)
        {
            var columnOrd = reader.GetOrdinal(columnName);
            // A NULL column becomes null, not an empty string, so callers must tell the two apart.
            return reader.IsDBNull(columnOrd) ? null : reader.GetString(columnOrd);
        }

        /// <summary>
        /// Nullable type wrapper for null-able values handling in Melroro' Clarion database.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Nullable DateTime type.</returns>
        public static DateTime? GetNullableDateTime(this DbDataReader reader, string columnName)
        {
            var columnOrd = reader.GetOrdinal(columnName);
            return reader.IsDBNull(columnOrd) ? (DateTime?)null : reader.GetDateTime(columnOrd);
        }

        /// <summary>
        /// Clarion convention use int32 values to store enumeration values.
        /// </summary>
        /// <typeparam name="T">Enum type to be converted to.</typeparam>
        /// <param name="reader"></param>
        /// <param name="columnName">The database column name to convert data from.</param>
        /// <returns>Enum type.</returns>
        public static T? GetNullableEnum<T>(this DbDataReader reader, string columnName)
            where T : struct =>
            reader.IsDBNull(reader.GetOrdinal(columnName))
            ? null
            : (T?)Enum.Parse(typeof(T), reader.GetInt32(reader.GetOrdinal(columnName)).ToString(), true);
    }
}
