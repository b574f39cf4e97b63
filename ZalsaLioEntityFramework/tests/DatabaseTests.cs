/*
 * Integration tests against a real SQL Server database, reached through the connection string in
 * the MELRORO_TEST_SQL environment variable. The first two tests write entity rows in one context
 * and read them back in fresh contexts, so each check sees what was stored rather than objects the
 * context still tracks. The third test sends raw SQL shaped like the program's own queries over a
 * plain SqlConnection and checks which rows they pick.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using Xunit;

namespace ZalsaLio.EntityFramework.Tests
{
    /// <summary>
    /// The model and the raw SQL the program sends, against the database README's test command starts.
    /// </summary>
    public class DatabaseTests
    {
        /// <summary>
        /// All three tests use this one string, so the variable must point at the same database for
        /// each of them.
        /// </summary>
        private static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");

        [Fact]
        public void EntitiesListAddUpdateAndDeleteRows()
        {
            // A fresh GUID name keeps the Single lookups below from matching rows left by earlier
            // runs.
            var name = Guid.NewGuid().ToString("N");
            var created = new DateTime(2024, 3, 1, 8, 15, 30);
            int articleId, commentId;
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var a = db.article.Add(new article { str_name = name, dec_price = 12.5m, time_created = created });
                // Built with the parameterless constructor, so int_category is the initializer's
                // 1, which the check further down reads back.
                var c = db.comment.Add(new comment { str_comment = name, bit_deleted = true, time_date = created });
                db.SaveChanges();
                articleId = a.id; commentId = c.id;
            }
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var a = db.article.Single(x => x.str_name == name);
                // Comparing one tuple reports all four values together when any of them differs; a
                // null int_category is what the test expects for a new article.
                Assert.Equal((articleId, 12.5m, created, (int?)null), (a.id, a.dec_price.Value, a.time_created.Value, a.int_category));
                var c = db.comment.Single(x => x.id == commentId);
                Assert.True(c.bit_deleted);
                Assert.Equal(1, c.int_category);
                // Setting a nullable column to null checks that the update writes NULL instead of
                // skipping the column.
                a.dec_price = null;
                c.bit_deleted = false;
                db.SaveChanges();
            }
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                Assert.Null(db.article.Single(x => x.id == articleId).dec_price);
                Assert.False(db.comment.Single(x => x.id == commentId).bit_deleted);
                db.article.Remove(db.article.Single(x => x.id == articleId));
                db.SaveChanges();
                // Any runs a new query after SaveChanges, so it confirms the delete reached the
                // database.
                Assert.False(db.article.Any(x => x.id == articleId));
            }
        }

        [Fact]
        public void GpsFeeWaypointKeepsItsImportedCoordinates()
        {
            var reference = Guid.NewGuid().ToString("N");
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                // Both coordinates carry eight decimal places, and the exact comparison further
                // down fails unless storage keeps all eight.
                db.gps_fee_waypoint.Add(new gps_fee_waypoint { str_external_reference = reference, dec_imported_longitude = 18.06512345m, dec_imported_latitude = 59.33212345m });
                db.SaveChanges();
            }
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var w = db.gps_fee_waypoint.Single(x => x.str_external_reference == reference);
                Assert.Equal((18.06512345m, 59.33212345m), (w.dec_imported_longitude.Value, w.dec_imported_latitude.Value));
            }
        }

        [Fact]
        public void RawQueriesOfTheProgramsShapesAnswerAsSqlServer()
        {
            // A random high company id keeps these inserts apart from existing rows and from other
            // runs.
            var company = new Random().Next(1000000, int.MaxValue);
            using (var conn = new SqlConnection(Dsn))
            {
                conn.Open();
                // Each insert adds 'w' as the writeback id and returns the new identity through
                // scope_identity.
                int Insert(string values) => Convert.ToInt32(new SqlCommand(
                    "insert into external_sync (int_company, int_attempts, time_executed, int_noretry, int_writebackid) values (" + values + ", 'w'); select scope_identity()", conn).ExecuteScalar());
                var first = Insert(company + ", null, null, null");
                Assert.Equal(first + 1, Insert(company + 1 + ", 1, dateadd(minute, -5, getdate()), 0"));
                Insert(company + 2 + ", 2, dateadd(hour, -3, getdate()), 0");
                Insert(company + 3 + ", 2, dateadd(hour, -3, getdate()), 1");

                // The sync loop's due-work query (MelroroSyncHandler.externalSyncToProcessExists).
                var due = new List<int>();
                using (var r = new SqlCommand("select distinct int_company from external_sync with (nolock) where time_completed is null and " +
                    "((isnull(int_attempts, 0) = 0) or (isnull(int_attempts, 0) = 1 and datediff(second,time_executed, getdate()) > 600) or " +
                    "(isnull(int_attempts, 0) = 2 and datediff(second,time_executed, getdate()) > 7200)) " +
                    "and (isnull(int_attempts, 0) = 0 or isnull(int_noretry, 0) = 0) and int_company between " + company + " and " + (company + 3), conn).ExecuteReader())
                    while (r.Read()) due.Add(r.GetInt32(0));
                // Tracing the query: company has null attempts, read as 0, so it is due; company+1
                // ran 300 seconds ago, not over 600, so it waits; company+2 ran 10800 seconds ago,
                // over 7200, so it is due; company+3 is excluded because int_noretry is 1.
                Assert.Equal(new[] { company, company + 2 }, due.OrderBy(x => x));

                // The report claim batch (MelroroReport.ReportClaimSql): claims one requested row, once.
                var report = Convert.ToInt32(new SqlCommand("insert into report (int_status, int_deleted, time_requested) values (0, 0, getdate()); select scope_identity()", conn).ExecuteScalar());
                // The update sets int_status to 1 and collects the claimed id through OUTPUT into
                // the table variable, so the final select returns only rows this batch changed.
                var claim = "set nocount on; declare @claimed table (id int); " +
                    "update report set int_status = 1, time_executed = getdate(), time_completed = null output inserted.id into @claimed " +
                    "where id = (select top 1 id from report with(readpast, updlock, rowlock) where int_deleted = 0 and id = " + report + " and int_status = 0 order by id); " +
                    "select report.id, report.int_status from report join @claimed claimed on claimed.id = report.id";
                using (var r = new SqlCommand(claim, conn).ExecuteReader())
                {
                    Assert.True(r.Read());
                    Assert.Equal((report, 1), (r.GetInt32(0), r.GetInt32(1)));
                }
                // The second run finds int_status already 1, so the inner select matches nothing
                // and no row comes back.
                using (var r = new SqlCommand(claim, conn).ExecuteReader())
                    Assert.False(r.Read());
            }
        }
    }
}
