/*
 * Gives the tests two raw SQL helpers. Scalar opens a new connection per call and binds each
 * argument by position as @p0, @p1 and so on. Insert builds on Scalar to add one row and return
 * its new identity.
 */
using System;
using System.Data.SqlClient;
using System.Linq;

namespace Melroro.Tests
{
    /// <summary>Raw SQL against the database README's test command starts (MELRORO_TEST_SQL).</summary>
    static class Db
    {
        public static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");
        /// <summary>
        /// One shared generator supplies the random keys that keep each run's rows apart.
        /// </summary>
        public static readonly Random Random = new Random();

        public static object Scalar(string sql, params object[] args)
        {
            using var conn = new SqlConnection(Dsn);
            conn.Open();
            var cmd = new SqlCommand(sql, conn);
            for (var i = 0; i < args.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
            var r = cmd.ExecuteScalar();
            // A NULL result comes back as null instead of DBNull, so asserts can compare it with
            // null directly.
            return r is DBNull ? null : r;
        }

        public static int Insert(string table, string columns, params object[] values) =>
            Convert.ToInt32(Scalar($"insert into {table} ({columns}) values ({string.Join(",", values.Select((_, i) => "@p" + i))}); select scope_identity()", values));
    }
}
