/*
 * Runs the whole nightly maintenance through the service container against a live database and
 * checks each step's effect on seeded rows. A second test checks one monthly date rule directly. A
 * third drives the once-a-day timing check with a settable clock. That third test's calls must run
 * in order, since each reads and writes the last-run setting in meta_setting.
 */
using System;
using System.Linq;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using Melroro.Tests;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.Tests
{
    /// <summary>The nightly maintenance as the container builds it, against the DB stand-in.</summary>
    public class DatabaseMaintenanceTests
    {

        /// <summary>
        /// Opens a fresh connection per call and returns the first column of the first row, or null
        /// when the batch yields no row; callers append select scope_identity() to get a new id.
        /// </summary>
        static object Sql(string sql)
        {
            using var c = new SqlConnection(ProgramServices.Dsn);
            c.Open();
            return new SqlCommand(sql, c).ExecuteScalar();
        }

        [Fact]
        public async Task TheRunGoesThroughAllStepsDeactivatingEndedGpsUnitsAndDeletingOldMcpCalls()
        {
            // One unit whose contract ended yesterday and, next, one whose contract ends tomorrow;
            // a fresh Guid gives each run a distinct imei.
            var ended = Convert.ToInt32(Sql($"insert into gpsunit (str_imei, int_status, int_deleted, time_contract_end) values ('{Guid.NewGuid()}', 1, 0, '{DateTime.Today.AddDays(-1):yyyy-MM-dd}'); select scope_identity()"));
            var running = Convert.ToInt32(Sql($"insert into gpsunit (str_imei, int_status, int_deleted, time_contract_end) values ('{Guid.NewGuid()}', 1, 0, '{DateTime.Today.AddDays(1):yyyy-MM-dd}'); select scope_identity()"));
            // Dated 400 days back and expected gone after the run.
            var old = Convert.ToInt32(Sql($"insert into mcp_external_call (time_called) values ('{DateTime.Now.AddDays(-400):yyyy-MM-dd}'); select scope_identity()"));
            // an unused discussion a year old, with a message and an action on a work order, and a salesman who is there
            var salesman = Sql("insert into salesman (str_name) values ('h074'); select scope_identity()");
            var discussion = Sql($"insert into chatbot_discussion (int_salesman, time_created, time_modified) values ({salesman}, '{DateTime.Now.AddDays(-366):yyyy-MM-dd}', '{DateTime.Now.AddDays(-366):yyyy-MM-dd}'); select scope_identity()");
            var action = Sql($"insert into chatbot_message (int_discussion) values ({discussion}); insert into chatbot_action (int_discussion, int_status) values ({discussion}, 2); select scope_identity()");
            // The purge rule is active but has no interval, so the GdprPurgeSchedule step is
            // expected to count zero rules with an interval.
            Sql($"insert into chatbot_action_workorder (int_action, int_workorder) values ({action}, 1); insert into purge_rule (bit_active, int_intervalmonths) values (1, null)");
            // a checkpoint of no project every Monday from today: without the API's log command the step makes its logs
            var monday = DateTime.Today.AddDays(((int)DayOfWeek.Monday - (int)DateTime.Today.DayOfWeek + 7) % 7);
            // The inner Sql call inserts an object_value first, and its identity becomes
            // int_objectitemtype; int_due_in_days 2 is why the log's due date is checked as Monday
            // plus two days.
            var item = Sql($"insert into objectitem (int_objectitemtype, int_intervaltype, int_interval, int_weekdays, time_from, int_due_in_days) values ({Sql("insert into object_value (int_no) values (5); select scope_identity()")}, 2, 1, 1, '{DateTime.Today:yyyy-MM-dd}', 2); select scope_identity()");

            // Resolves the service from the shared container, so the run sees the steps as the
            // program registers them.
            var result = await ProgramServices.Services.Value.GetRequiredService<IDatabaseMaintenanceService>().Run();

            // Eight steps, the first and the eighth named as shown, and no failed step.
            Assert.Equal((8, "GpsUnitDeactivationDate", "RebuildIndexes", 0), (result.Steps.Count, result.Steps[0].Name, result.Steps[7].Name, result.FailedSteps));
            Assert.Contains("Active rules with an interval: 0", result.Steps.Single(x => x.Name == "GdprPurgeSchedule").Lines);
            // At least one ChatbotPurge line must report a nonzero batch delete.
            Assert.Contains(result.Steps.Single(x => x.Name == "ChatbotPurge").Lines, x => x.StartsWith("Deleted ") && x.EndsWith(" batch.") && !x.StartsWith("Deleted 0 "));
            Assert.StartsWith("Indexes: ", result.Steps[7].Lines[0]);
            Assert.Contains(result.Steps.Single(x => x.Name == "GenerateCheckpointLogs").Lines, x => x.Contains(", logs created: ") && !x.Contains(", logs created: 0,"));
            // Exactly one open (status 0) log for the seeded item, on the coming Monday and due
            // two days later.
            Assert.Equal(1, Sql($"select count(*) from object_item_log where int_objectitem = {item} and int_status = 0 and convert(nvarchar, time_interval, 23) = '{monday:yyyy-MM-dd}' and convert(nvarchar, time_due, 23) = '{monday.AddDays(2):yyyy-MM-dd}'"));
            // count(*) comes back as int; any other type maps to -1, so the assert fails instead
            // of throwing on a cast.
            Assert.Equal(0, Sql($"select count(*) from chatbot_message where int_discussion = {discussion}") is int n ? n : -1);
            // Null because no row matches, so the work-order link of the old discussion's action
            // is gone.
            Assert.Null(Sql($"select id from chatbot_action_workorder where int_action = {action}"));
            // The ended unit drops to status 0 while the running one keeps 1.
            Assert.Equal((0, 1), (Sql($"select int_status from gpsunit where id = {ended}"), Sql($"select int_status from gpsunit where id = {running}")));
            Assert.Null(Sql($"select id from mcp_external_call where id = {old}"));
        }

        [Fact]
        public void AMonthlyCheckpointWithoutADayOfMonthFallsOnTheFirst()
        {
            var item = new GenerateCheckpointLogs.ObjectItemModel
            {
                IntervalType = ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums.IntervalType.SpecificDayInMonth,
                Interval = 1,
                From = new DateTime(2024, 1, 10),
            };

            // From is 10 January, so 1 January is skipped, and the range up to 31 March yields the
            // first of February and the first of March.
            Assert.Equal(new[] { new DateTime(2024, 2, 1), new DateTime(2024, 3, 1) }, item.GenerateDates(new DateTime(2024, 1, 1), new DateTime(2024, 3, 31)));
        }

        /// <summary>
        /// Settable time, moved by the Due helper below.
        /// </summary>
        class Clock : IMaintenanceClock { public DateTime Now { get; set; } }

        /// <summary>
        /// One instance satisfies all eight step interfaces, so the same object fills every step
        /// slot of the constructor; its Run does nothing, which keeps the timing test off the
        /// database steps.
        /// </summary>
        class Step : GpsUnitDeactivationDate.IGpsUnitDeactivationDateStep, ExternalSyncConfigTerminationDate.IExternalSyncConfigTerminationDateStep,
            GdprPurgeSchedule.IGdprPurgeScheduleStep, GenerateCheckpointLogs.IGenerateCheckpointLogsStep, McpExternalCallCleanup.IMcpExternalCallCleanupStep,
            ChatbotPurge.IChatbotPurgeStep, ChatbotUserPurge.IChatbotUserPurgeStep, RebuildIndexes.IRebuildIndexesStep
        {
            public string Name => "S";
            public Task Run(MaintenanceLog log) => Task.CompletedTask;
        }

        [Fact]
        public void RunIfDueRunsOncePerDayInsideTheWindow()
        {
            // Removes the stored last run, so the first check is judged only on the window.
            Sql("delete from meta_setting where str_property = 'database_maintenance_last_run'");
            var lastRun = ProgramServices.Services.Value.GetRequiredService<ILastRunRepository>();
            var step = new Step();
            var clock = new Clock { Now = DateTime.Today.AddHours(3.99) };
            var service = new DatabaseMaintenanceService(clock, lastRun, NullLogger<DatabaseMaintenanceService>.Instance, step, step, step, step, step, step, step, step);
            // Moves the clock to today plus the given hours and reports whether RunIfDue returned
            // non-null, which the test takes as the sign that a run happened.
            bool Due(double hours) { clock.Now = DateTime.Today.AddHours(hours); return service.RunIfDue().GetAwaiter().GetResult() != null; }

            Assert.False(Due(3.99));
            // 4:00 opens the window, and no run is recorded yet for today.
            Assert.True(Due(4));
            // Still inside the window, but a run already happened today.
            Assert.False(Due(5));
            Assert.False(Due(24 + 7)); // the window end is exclusive
            // 6.9 hours into the next day (06:54) is inside the window and falls on a later day
            // than the last run, so it runs once more.
            Assert.True(Due(24 + 6.9));
        }
    }
}
