/*
 * Reads and updates rows of the external_sync_config table over plain ADO.NET, opening a fresh
 * SqlConnection per call with the connection string taken from the injected options.
 * GetSyncsToExecute picks the due configs of a group using last-run interval, time-of-day window,
 * weekday mask and Resync status, and also flags whether a resync is due. The other methods each
 * change or read one row chosen by Id to track a run. SyncStarted stamps time_lastrun and clears
 * the completion stamp; SyncCompleted or InvokeFailed then stamps completion and sets activity
 * back to inactive; ResyncCompleted records a finished resync. Every due check and every timestamp
 * written comes from the database server clock (GETDATE), and the next GetSyncsToExecute call
 * compares against those stamps.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Services.ExternalSyncConfig;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Infrastructure.Extensions.SqlDataReader;

namespace ZalsaLio.Infrastructure.ExternalSync
{
    /// <summary>
    /// Keeps scheduling and run state for external syncs in the external_sync_config table. Each
    /// method opens its own connection, so calls are not joined into one transaction.
    /// </summary>
    public class ExternalSyncConfigRepository : IExternalSyncConfigRepository, IExternalSyncConfigService
    {
        #region Dependency injection

        /// <summary>
        /// Supplies DatabaseConnectionString, which every method reads when it opens its own
        /// connection.
        /// </summary>
        private readonly ISystemOptions _systemOptions;

        /// <summary>
        /// Only stores the options; no connection is opened until a method runs.
        /// </summary>
        public ExternalSyncConfigRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        #endregion

        /// <summary>
        /// Returns the configs of the given group that are due now. The list is empty when nothing
        /// is due.
        /// </summary>
        public IEnumerable<ExternalSyncConfig> GetSyncsToExecute(int group)
        {
            // Disposing the connection at the end of the block closes it once the list is
            // complete.
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                // A new SqlConnection starts closed, so Open runs on every call.
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // datepart(dw) in the query below depends on the session language. Under Swedish
                // the week starts on Monday, so Monday is 1 and Sunday is 7. Dropping or changing
                // this line shifts which int_weekdays bit matches each day.
                new SqlCommand("SET LANGUAGE Swedish", conn).ExecuteNonQuery();

                // The self-join pairs rows of the same company. A p1 row with int_priority = 1
                // comes back once for every due config (p2) of that company in the group, itself
                // included. Other rows pair only with themselves. A priority config can therefore
                // appear several times, and only while it is due itself.
                var query = @"select p1.*,
                                                (select top 1 str_trashcustomerno from company with (nolock) where company.id = p1.int_company) as str_trashcustomerno, 
                                                case when 
                                                p1.int_resyncinterval > 0 
                                                and isnull(datediff(second, p1.time_lastresync, getdate()), p1.int_resyncinterval) >= p1.int_resyncinterval 
                                                and (
                                                (
                                                (p1.time_resyncafter = '' or left(convert(time, GETDATE()), 5) >= p1.time_resyncafter) 
                                                and (p1.time_resyncbefore = '' or left(convert(time, GETDATE()), 5) < p1.time_resyncbefore) 
                                                ) or (
                                                p1.time_resyncafter > p1.time_resyncbefore 
                                                and (
                                                (p1.time_resyncafter = '' or left(convert(time, GETDATE()), 5) >= p1.time_resyncafter) 
                                                or (p1.time_resyncbefore = '' or left(convert(time, GETDATE()), 5) < p1.time_resyncbefore) 
                                                )
                                                )
                                                )
                                                then 1 else 0 end as int_autoresync 
                                                from external_sync_config p1 with (nolock), external_sync_config p2 with (nolock) 
                                                where p1.int_company = p2.int_company 
                                                and (p1.int_priority = 1 or p1.id = p2.id) 
                                                and p1.int_group = @Group 
                                                and p2.int_group = @Group 
                                                and p1.int_interval >= 0 
                                                and p2.int_interval >= 0 
                                                and p1.int_status <> @ExternalSyncStatusInactive
                                                and p2.int_status <> @ExternalSyncStatusInactive
                                                and (isnull(datediff(second,p1.time_lastrun, getdate()), p1.int_interval) >= p1.int_interval or p1.int_status = @ExternalSyncStatusResync) 
                                                and (isnull(datediff(second,p2.time_lastrun, getdate()), p2.int_interval) >= p2.int_interval or p2.int_status = @ExternalSyncStatusResync) 
                                                and (
                                                (
                                                (p1.time_startafter = '' or left(convert(time, GETDATE()), 5) >= p1.time_startafter) 
                                                and (p1.time_startbefore = '' or left(convert(time, GETDATE()), 5) < p1.time_startbefore) 
                                                ) or (
                                                p1.time_startafter > p1.time_startbefore 
                                                and (
                                                (p1.time_startafter = '' or left(convert(time, GETDATE()), 5) >= p1.time_startafter) 
                                                or (p1.time_startbefore = '' or left(convert(time, GETDATE()), 5) < p1.time_startbefore) 
                                                )
                                                ) or p1.int_status = @ExternalSyncStatusResync
                                                ) 
                                                and (
                                                (
                                                (p2.time_startafter = '' or left(convert(time, GETDATE()), 5) >= p2.time_startafter) 
                                                and (p2.time_startbefore = '' or left(convert(time, GETDATE()), 5) < p2.time_startbefore) 
                                                ) or (
                                                p2.time_startafter > p2.time_startbefore 
                                                and (
                                                (p2.time_startafter = '' or left(convert(time, GETDATE()), 5) >= p2.time_startafter) 
                                                or (p2.time_startbefore = '' or left(convert(time, GETDATE()), 5) < p2.time_startbefore) 
                                                )
                                                ) or p2.int_status = @ExternalSyncStatusResync
                                                ) 
                                                and isnull(p1.int_weekdays, 2+4+8+16+32+64+128) & power(2, datepart(dw, GETDATE())) > 0 
                                                order by p2.int_company, p2.int_resourcetype";
                // The command runs on the same connection, so the Swedish session language is in
                // effect for datepart. The start window compares the server time as an "HH:mm"
                // string with time_startafter and time_startbefore, so the bounds must be stored
                // in that zero-padded form, and an empty bound is open. When after is greater than
                // before, the window wraps midnight. With 22:00 and 06:00, 23:30 passes through
                // now >= after, 03:00 passes through now < before, and 12:00 fails both. The
                // resync window for int_autoresync follows the same rule.
                var cmd = new SqlCommand(query, conn);
                // Both sides of the join must be in the requested group, have int_interval of zero
                // or more and not be Inactive, so a negative interval keeps a row out whatever
                // else holds. The with (nolock) hints let the read skip locks, so it can see rows
                // another session has not committed.
                cmd.Parameters.AddWithValue("@Group", group);
                // Statuses are passed as their int values, as stored in int_status.
                cmd.Parameters.AddWithValue("@ExternalSyncStatusInactive", (int) ExternalSyncStatus.Inactive);
                // The interval test counts seconds since time_lastrun. A config that has never run
                // counts as due, because ISNULL substitutes the interval itself. With int_interval
                // 3600 and a last run 50 minutes ago, 3000 < 3600 keeps it out. Resync status
                // skips both this test and the start window, but the weekday mask still applies to
                // p1.
                cmd.Parameters.AddWithValue("@ExternalSyncStatusResync", (int) ExternalSyncStatus.Resync);
                // The weekday mask holds one bit per day, from 2 for Monday up to 128 for Sunday,
                // and null means 254, every day. With int_weekdays 62 (Monday to Friday), a
                // Saturday gives dw 6 and 62 & 64 = 0, so the row is dropped.
                var dr = cmd.ExecuteReader();
                // int_autoresync is 1 only when int_resyncinterval is positive, the resync
                // interval has elapsed since time_lastresync (a config never resynced counts as
                // elapsed), and now is inside the resync window. With 86400 and a last resync 25
                // hours ago, 90000 >= 86400 gives 1 if the window allows. It never affects which
                // rows are returned.
                var list = new List<ExternalSyncConfig>();
                while (dr.Read())
                {
                    // Each row becomes its own object, so a priority config paired with several
                    // due configs comes back as several objects with the same Id. The
                    // str_trashcustomerno subquery takes the first matching company row and yields
                    // null when none matches.
                    list.Add(new ExternalSyncConfig
                    {
                        Id = dr.GetFieldValue<int>("id"),
                        Company = dr.GetFieldValue<int?>("int_company"),
                        ResourceType = dr.GetFieldValue<int?>("int_resourcetype"),
                        Status = dr.GetFieldValue<int?>("int_status"),
                        Activity = dr.GetFieldValue<int?>("int_activity"),
                        Sync = dr.GetFieldValue<DateTime>("time_sync"),
                        SyncKey = dr.GetFieldValue<string>("str_synckey"),
                        Group = dr.GetFieldValue<int?>("int_group"),
                        Priority = dr.GetFieldValue<int?>("int_priority"),
                        Created = dr.GetFieldValue<DateTime?>("time_created"),
                        Modified = dr.GetFieldValue<DateTime?>("time_modified"),
                        LastRun = dr.GetFieldValue<DateTime?>("time_lastrun"),
                        Interval = dr.GetFieldValue<int?>("int_interval"),
                        StartAfter = dr.GetFieldValue<string>("time_startafter"),
                        StartBefore = dr.GetFieldValue<string>("time_startbefore"),
                        ResyncAfter = dr.GetFieldValue<string>("time_resyncafter"),
                        ResyncBefore = dr.GetFieldValue<string>("time_resyncbefore"),
                        ResyncInterval = dr.GetFieldValue<int?>("int_resyncinterval"),
                        LastRunCompleted = dr.GetFieldValue<DateTime?>("time_lastruncompleted"),
                        TotalUnits = dr.GetFieldValue<int?>("int_total_units"),
                        ProcessedUnits = dr.GetFieldValue<int?>("int_processed_units"),
                        Weekdays = dr.GetFieldValue<int?>("int_weekdays"),
                        Metadata = dr.GetFieldValue<string>("str_metadata"),
                        Name = dr.GetFieldValue<string>("str_name"),
                        LastResync = dr.GetFieldValue<DateTime?>("time_lastresync"),
                        Parameter1 = dr.GetFieldValue<string>("str_parameter1"),
                        Parameter2 = dr.GetFieldValue<string>("str_parameter2"),
                        Parameter3 = dr.GetFieldValue<string>("str_parameter3"),
                        Parameter4 = dr.GetFieldValue<string>("str_parameter4"),
                        Parameter5 = dr.GetFieldValue<string>("str_parameter5"),
                        Parameter6 = dr.GetFieldValue<string>("str_parameter6"),
                        Parameter7 = dr.GetFieldValue<string>("str_parameter7"),
                        Parameter8 = dr.GetFieldValue<string>("str_parameter8"),
                        Parameter9 = dr.GetFieldValue<string>("str_parameter9"),
                        Parameter10 = dr.GetFieldValue<string>("str_parameter10"),
                        Parameter11 = dr.GetFieldValue<string>("str_parameter11"),
                        Parameter12 = dr.GetFieldValue<string>("str_parameter12"),
                        Parameter13 = dr.GetFieldValue<string>("str_parameter13"),
                        Parameter14 = dr.GetFieldValue<string>("str_parameter14"),
                        Parameter15 = dr.GetFieldValue<string>("str_parameter15"),
                        Parameter16 = dr.GetFieldValue<string>("str_parameter16"),
                        Parameter17 = dr.GetFieldValue<string>("str_parameter17"),
                        Parameter18 = dr.GetFieldValue<string>("str_parameter18"),
                        Parameter19 = dr.GetFieldValue<string>("str_parameter19"),
                        Parameter20 = dr.GetFieldValue<string>("str_parameter20"),
                        SyncError = dr.GetFieldValue<string>("str_syncerror"),
                        TrashCustomerNo = dr.GetFieldValue<string>("str_trashcustomerno"),
                        AutoResync = dr.GetFieldValue<int?>("int_autoresync"),
                        Api = dr.GetFieldValue<int?>("int_api"),
                    });
                }

                // Rows arrive sorted by the paired config's company and resource type, so a
                // priority config sits among its company's rows, at the position of the config it
                // was paired with.
                return list;
            }
        }

        /// <summary>
        /// Forwards to the Id overload; a null externalSyncConfig throws before any connection is
        /// opened.
        /// </summary>
        public void SetError(ExternalSyncConfig externalSyncConfig, string error)
        {
            // Uses only the Id; the rest of the object is ignored.
            SetError(externalSyncConfig.Id, error);
        }

        /// <summary>
        /// Writes only str_syncerror. Activity, status and timestamps stay as they are, unlike
        /// InvokeFailed, which also stamps the run.
        /// </summary>
        public void SetError(int? externalSyncConfigId, string error)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"UPDATE [external_sync_config]
                           SET str_syncerror = @Error
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfigId);
                // error must not be null. It is cut to at most 400 characters, so a 1000-character
                // message keeps its first 400.
                cmd.Parameters.AddWithValue("@Error", error.Substring(0, Math.Min(error.Length, 400)));
                // The affected-row count is discarded, so an Id with no row changes nothing and
                // raises no error.
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Forwards to the Id overload in the same way as SetError above.
        /// </summary>
        public void UpdateSyncTime(ExternalSyncConfig externalSyncConfig)
        {
            // Uses only the Id; the rest of the object is ignored.
            UpdateSyncTime(externalSyncConfig.Id);
        }

        /// <summary>
        /// Stamps time_sync with the database server's current time, not the application's clock.
        /// </summary>
        public void UpdateSyncTime(int? externalSyncConfigId)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"UPDATE [external_sync_config]
                           SET time_sync = GETDATE()
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfigId);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Unlike UpdateSyncTime, which stamps the moment of the call, this keeps time_sync at the
        /// start of the current run. For a run started at 10:00 and finished at 10:20, time_sync
        /// becomes 10:00.
        /// </summary>
        public void UpdateSyncTimeToRunStart(ExternalSyncConfig externalSyncConfig)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // Sets time_sync to the start stamp that SyncStarted wrote to time_lastrun, or to
                // now if the config has never run.
                var query = @"UPDATE [external_sync_config]
                           SET time_sync = ISNULL(time_lastrun, GETDATE())
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Writes the new status and mirrors it on the object; SyncCompleted later writes that
        /// Status field back to the row.
        /// </summary>
        public ExternalSyncConfig SetStatus(ExternalSyncConfig externalSyncConfig, ExternalSyncStatus status)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"UPDATE [external_sync_config]
                           SET int_status = @Status
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                // The enum is stored as its int value, matching the casts used in
                // GetSyncsToExecute.
                cmd.Parameters.AddWithValue("@Status", (int)status);
                cmd.ExecuteNonQuery();
            }

            // Runs only after the update returned, so on an exception the object keeps its old
            // status. The same instance is changed and returned.
            externalSyncConfig.Status = (int)status;

            return externalSyncConfig;
        }

        /// <summary>
        /// Call this at the start of a run; it also clears str_syncerror so an earlier error does
        /// not linger. The object's own LastRun is left unchanged, so afterwards it no longer
        /// equals the row's time_lastrun, which InvokeFailed compares against.
        /// </summary>
        public void SyncStarted(ExternalSyncConfig externalSyncConfig)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // Clearing time_lastruncompleted marks the run as in progress until SyncCompleted
                // or InvokeFailed stamps it again. The new time_lastrun restarts the interval
                // count in GetSyncsToExecute.
                var query = @"UPDATE [external_sync_config]
                           SET str_syncerror = '',
                                int_activity = @ExternalSyncActivity,
                                time_lastrun = GETDATE(),
                                time_lastruncompleted = null
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                // Activity stays Active until SyncCompleted or InvokeFailed sets it to Inactive.
                cmd.Parameters.AddWithValue("@ExternalSyncActivity", (int)ExternalSyncActivity.Active);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Reads the current int_status from the table rather than the object's Status, so it sees
        /// changes written since the object was loaded.
        /// </summary>
        public int? GetSyncStatus(ExternalSyncConfig externalSyncConfig)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"SELECT int_status FROM [external_sync_config] WHERE Id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                // When no row matches, ExecuteScalar returns null and so does this method.
                return (int?)cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Overwrites str_synckey in the row only; the object's SyncKey keeps its old value.
        /// </summary>
        public void UpdateSyncKey(ExternalSyncConfig externalSyncConfig, string syncKey)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"UPDATE [external_sync_config]
                           SET str_synckey = @SyncKey
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                cmd.Parameters.AddWithValue("@SyncKey", syncKey);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Ends a successful run: activity goes to Inactive and time_lastruncompleted is stamped.
        /// time_lastrun and str_syncerror are left as earlier calls set them.
        /// </summary>
        public void SyncCompleted(ExternalSyncConfig externalSyncConfig)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var query = @"UPDATE [external_sync_config]
                           SET int_activity = @ExternalSyncActivity,
                               time_lastruncompleted = GETDATE(),
                               int_status = @Status
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                cmd.Parameters.AddWithValue("@ExternalSyncActivity", (int)ExternalSyncActivity.Inactive);
                // Writes back whatever Status the object holds, so a value set through SetStatus
                // carries over. If it was never changed, the status loaded with the object is
                // written back.
                cmd.Parameters.AddWithValue("@Status", externalSyncConfig.Status);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Ends a failed run. Because time_lastrun is stamped again, the interval counts from the
        /// failure: with int_interval 600 and a failure at 10:05, the config is next due at 10:15.
        /// </summary>
        public void InvokeFailed(ExternalSyncConfig externalSyncConfig, string error)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // The update applies only while time_lastrun still equals the LastRun this object
                // holds. A null is matched explicitly, since = NULL is never true. If a newer
                // time_lastrun has been stamped since the object was loaded, no row changes. A
                // Resync status drops back to Active; other statuses are kept.
                var query = @"UPDATE [external_sync_config]
                           SET str_syncerror = @Error,
                               int_activity = @ExternalSyncActivity,
                               time_lastrun = GETDATE(),
                               time_lastruncompleted = GETDATE(),
                               int_status = CASE WHEN int_status = @ExternalSyncStatusResync THEN @ExternalSyncStatusActive ELSE int_status END
                         WHERE id = @Id
                           AND (time_lastrun = @LastRun OR (time_lastrun IS NULL AND @LastRun IS NULL))";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                // Same 400-character cut as SetError; error must not be null.
                cmd.Parameters.AddWithValue("@Error", error.Substring(0, Math.Min(error.Length, 400)));
                cmd.Parameters.AddWithValue("@ExternalSyncActivity", (int)ExternalSyncActivity.Inactive);
                cmd.Parameters.AddWithValue("@ExternalSyncStatusResync", (int)ExternalSyncStatus.Resync);
                // Resync maps to Active, so after a failed resync the config no longer skips the
                // interval and start-window checks in GetSyncsToExecute.
                cmd.Parameters.AddWithValue("@ExternalSyncStatusActive", (int)ExternalSyncStatus.Active);
                // A null LastRun must be sent as DBNull, not as a C# null, so the parameter still
                // reaches the IS NULL branch.
                cmd.Parameters.Add("@LastRun", SqlDbType.DateTime).Value = externalSyncConfig.LastRun ?? (object)DBNull.Value;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Marks a resync finished without touching time_lastrun, activity or the error text.
        /// </summary>
        public void ResyncCompleted(ExternalSyncConfig externalSyncConfig)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // The resync interval in GetSyncsToExecute counts from this stamp. The config is
                // active again, as after a failed invoke.
                var query = @"UPDATE [external_sync_config]
                           SET time_lastresync = GETDATE(),
                               int_status = @ExternalSyncStatusActive
                         WHERE id = @Id";
                // With int_resyncinterval 3600, int_autoresync stays 0 for the hour after this
                // stamp.
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                cmd.Parameters.AddWithValue("@ExternalSyncStatusActive", (int)ExternalSyncStatus.Active);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Stores the progress figures exactly as given; for example, 100 and 40 after 40 of 100
        /// units.
        /// </summary>
        public void UpdateSyncStatistics(ExternalSyncConfig externalSyncConfig, int totalUnits, int processedUnits)
        {
            using (var conn = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                // Both counts are overwritten, not added to.
                var query = @"UPDATE [external_sync_config]
                           SET int_total_units = @TotalUnits,
                               int_processed_units = @ProccessedUnits
                         WHERE id = @Id";
                var cmd = new SqlCommand(query, conn);
                cmd.Parameters.AddWithValue("@Id", externalSyncConfig.Id);
                cmd.Parameters.AddWithValue("@TotalUnits", totalUnits);
                cmd.Parameters.AddWithValue("@ProccessedUnits", processedUnits);
                cmd.ExecuteNonQuery();
            }
        }
    }
}
