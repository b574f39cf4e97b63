/*
 * Deletes every row matching a LINQ filter in one batched SQL statement, without loading the
 * entities.
 */
using System;
using System.Data;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace ZalsaLio.EntityFramework.Extensions {
    public static class DeleteWhereExtension {
        public static void DeleteWhere<T>(this DbContext db, Expression<Func<T, bool>> filter) where T : class {
            var items = db.Set<T>().Where(filter);
            // For an Entity Framework 6 query, ToString returns the generated SELECT text.
            var sql = items.ToString();
            // The loop deletes up to 10000 rows per pass until @@ROWCOUNT is 0. It reuses
            // everything from the first "FROM" onward and relies on the generated SQL aliasing the
            // table as [Extent1].
            var deleteSql = @"Declare @Deleted_Rows INT;
            Set @Deleted_Rows = 1;
            While (@Deleted_Rows > 0)
            BEGIN
                DELETE TOP(10000) [Extent1] " + sql.Substring(sql.IndexOf("FROM")) + @"
            Set @Deleted_Rows = @@ROWCOUNT;
            End";

            // Reflection reaches the private _internalQuery and then _objectQuery fields to get
            // the query's parameters; First throws if a field is not found.
            var objectQuery = items
                .GetType()
                .GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                .Where(field => field.Name == "_internalQuery")
                .Select(field => field.GetValue(items))
                .First();

            var parameters = objectQuery
                    .GetType()
                    .GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                    .Where(field => field.Name == "_objectQuery")
                    .Select(field => field.GetValue(objectQuery))
                    .First() as System.Data.Entity.Core.Objects.ObjectQuery;

            // Each parameter keeps its name, so the placeholders inside the reused FROM/WHERE text
            // bind to the same values.
            var sqlParams = parameters.Parameters.Select(p => new SqlParameter(p.Name, p.Value)).ToArray();
            db.Database.ExecuteSqlCommand(deleteSql, sqlParams);
        }
    }
}
