/*
 * Integration tests for ExternalSyncConfigRepository against a live database. Each test instance
 * draws a random group id, so its rows never meet those of other tests or runs. Row inserts
 * configs and Col reads a single column back. The first test pins which configs GetSyncsToExecute
 * returns and how ResyncCompleted clears AutoResync. The second walks one row through start,
 * completion, failure and status changes and checks the run state stored after each step.
 */
using System;
using System.Linq;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Infrastructure.ExternalSync;

namespace ZalsaLio.Infrastructure.Tests
{
    public class ExternalSyncConfigRepositoryTests
    {
        readonly ExternalSyncConfigRepository _repo = new(new SystemOptions { DatabaseConnectionString = Db.Dsn });
        /// <summary>
        /// The exclusive upper bound of int.MaxValue - 2 leaves room for _group + 1, which serves
        /// as a second company and a second group, without overflow.
        /// </summary>
        readonly int _group = Db.Random.Next(1000000, int.MaxValue - 2);

        /// <summary>
        /// Defaults are status 1, interval 60, empty start window, no weekday mask and priority 0.
        /// Only type 1 gets a resync interval of 60, the rest 0, which is why due[0] alone is
        /// expected to report AutoResync 1.
        /// </summary>
        int Row(int company, int type, int status = 1, int interval = 60, DateTime? lastRun = null, string after = "", string before = "", int? weekdays = null, int priority = 0, int? group = null) =>
            Db.Insert("external_sync_config", "int_group,int_company,int_resourcetype,int_status,int_interval,time_lastrun,time_startafter,time_startbefore,int_weekdays,int_priority,time_resyncafter,time_resyncbefore,int_resyncinterval",
                group ?? _group, company, type, status, interval, lastRun, after, before, weekdays, priority, "", "", type == 1 ? 60 : 0);

        static object Col(int id, string column) => Db.Scalar($"select {column} from external_sync_config where id = @p0", id);

        [Fact]
        public void GetSyncsToExecuteReturnsTheDueConfigsOfTheGroup()
        {
            int c = _group, c2 = _group + 1;
            var now = DateTime.Now;
            string At(double hours) => now.AddHours(hours).ToString("HH:mm");
            // Shift binds looser than + and %, so this is 1 << ((d + 6) % 7 + 1). Wednesday (3)
            // gives (9 % 7) + 1 = 3, mask 8; Sunday (0) gives 6 + 1 = 7, mask 128; bit 0 is never
            // used.
            var today = 1 << ((int)now.DayOfWeek + 6) % 7 + 1; // Monday = 1 .. Sunday = 7 under Swedish
            // These rows are expected to be due: a status-2 row despite a fresh lastRun, a window
            // whose start-after lies later than its start-before, today's weekday bit, and a row
            // of the second company.
            var due = new[]
            {
                Row(c, 1),
                Row(c, 3, status: 2, interval: 3600, lastRun: now),
                Row(c, 7, after: At(1), before: At(0.5)),
                Row(c, 9, weekdays: today),
                Row(c2, 2),
            };
            // The expected list holds this row twice, so a priority of 1 is expected to make
            // GetSyncsToExecute return it twice.
            var priority = Row(c2, 1, priority: 1);
            Row(c, 2, interval: 3600, lastRun: now);
            Row(c, 4, status: 0);
            Row(c, 5, interval: -1);
            Row(c, 6, after: At(1), before: At(2));
            // 254 has bits 1 to 7 set, so this masks every weekday but today; for Wednesday it is
            // 254 & ~8 = 246.
            Row(c, 8, weekdays: 254 & ~today);
            Row(c, 10, group: _group + 1);

            var list = _repo.GetSyncsToExecute(_group).ToList();
            Assert.Equal(due.Concat(new[] { priority, priority }).OrderBy(x => x), list.Select(x => x.Id).OrderBy(x => x));
            // Unlike the id check, this compares in result order: the four company-c rows come
            // first, then the three for c2.
            Assert.Equal(new[] { c, c, c, c, c2, c2, c2 }, list.Select(x => x.Company.Value));
            Assert.Equal(1, list.Single(x => x.Id == due[0]).AutoResync);

            _repo.ResyncCompleted(list.Single(x => x.Id == due[0]));
            // After ResyncCompleted the same config is still returned, but with AutoResync
            // cleared.
            Assert.Equal(0, _repo.GetSyncsToExecute(_group).Single(x => x.Id == due[0]).AutoResync);
        }

        [Fact]
        public void RunStateFollowsStartCompletionAndFailedInvokes()
        {
            var lastRun = new DateTime(2020, 1, 2, 3, 4, 5);
            var id = Row(_group, 1, status: (int)ExternalSyncStatus.Resync, interval: 3600, lastRun: lastRun);
            var cfg = _repo.GetSyncsToExecute(_group).Single();

            _repo.UpdateSyncTimeToRunStart(cfg);
            // Starting a run copies the row's last-run time into time_sync; UpdateSyncTime then
            // stamps the current time.
            Assert.Equal(lastRun, Col(id, "time_sync"));
            _repo.UpdateSyncTime(cfg);
            Assert.True((DateTime)Col(id, "time_sync") > DateTime.Now.AddMinutes(-1));

            // A 500-character error is stored cut to 400 characters, status set back to 1 and
            // activity to 0, and the config is no longer returned as due.
            _repo.InvokeFailed(cfg, new string('e', 500));
            Assert.Equal((1, 0, 400), ((int)Col(id, "int_status"), (int)Col(id, "int_activity"), ((string)Col(id, "str_syncerror")).Length));
            Assert.NotNull(Col(id, "time_lastruncompleted"));
            Assert.Empty(_repo.GetSyncsToExecute(_group));
            _repo.InvokeFailed(cfg, "stale"); // LastRun no longer matches the row
            Assert.Equal(400, ((string)Col(id, "str_syncerror")).Length);

            _repo.SyncStarted(cfg);
            // SyncStarted marks the row active (activity 1), blanks the error to an empty string
            // and clears the completion time.
            Assert.Equal((1, "", null), ((int)Col(id, "int_activity"), Col(id, "str_syncerror"), Col(id, "time_lastruncompleted")));
            _repo.SetStatus(cfg, ExternalSyncStatus.Resync);
            Assert.Single(_repo.GetSyncsToExecute(_group));

            // SyncCompleted writes the status held on the config object, so changing it here is
            // what sets the row to 0 and removes it from the due list.
            cfg.Status = (int)ExternalSyncStatus.Inactive;
            _repo.SyncCompleted(cfg);
            Assert.Equal((0, 0), ((int)Col(id, "int_status"), (int)Col(id, "int_activity")));
            Assert.NotNull(Col(id, "time_lastruncompleted"));
            Assert.Empty(_repo.GetSyncsToExecute(_group));
        }
    }
}
