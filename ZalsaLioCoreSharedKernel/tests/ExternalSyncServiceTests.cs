/*
 * Integration tests that run ExternalSyncService over the real repository against a database. They
 * cover the retry schedule of GetExternalSyncsToExecute, ExportHandler's attempt counting and
 * error storage, and GetNewerExternalSyncId. Each test inserts its own rows under a random company
 * and reads back only that company, so rows from other tests or runs don't interfere.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Infrastructure.ExternalSync;

namespace ZalsaLio.Core.SharedKernel.Tests
{
    /// <summary>The service over ZalsaLioInfrastructure's repository, against the database README's test command starts.</summary>
    public class ExternalSyncServiceTests
    {
        readonly ExternalSyncService _service = new(new ExternalSyncRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }));
        /// <summary>
        /// xUnit builds a new class instance per test, so each test gets its own company id in
        /// [1000000, int.MaxValue).
        /// </summary>
        readonly int _company = Db.Random.Next(1000000, int.MaxValue);

        class Model : IExternalSyncModel
        {
            public int CompanyId { get; set; }
            public IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes => new[] { ExternalSyncObjectType.Customer };
        }

        /// <summary>
        /// Inserts one row and returns its id. With attempts left null, time_executed stays null.
        /// Otherwise time_executed is set minutesAgo before now, so Row(attempts: 1, minutesAgo:
        /// 11) looks like a row first tried 11 minutes ago. completed stamps time_completed with
        /// now.
        /// </summary>
        int Row(ExternalSyncObjectType type = ExternalSyncObjectType.Customer, int? attempts = null, double minutesAgo = 0, int? noRetry = null, string writeBack = null, bool completed = false) =>
            Db.Insert("external_sync", "int_company,int_objecttype,int_attempts,time_executed,int_noretry,[int_writebackid ],time_completed",
                _company, (int)type, attempts, attempts == null ? null : DateTime.Now.AddMinutes(-minutesAgo), noRetry, writeBack, completed ? DateTime.Now : null);

        /// <summary>
        /// Asks for Customer rows of this test's company only, through Model.
        /// </summary>
        List<IExternalSyncModelResult> Due() => _service.GetExternalSyncsToExecute(new Model { CompanyId = _company }).ToList();

        [Fact]
        public void RetriesWaitLongerAfterEachAttemptAndStopAfterFour()
        {
            // The due rows bracket each wait. After one attempt, 9 minutes is too soon and 11 is
            // enough. After two, 119 minutes is too soon and 121 is enough. After three, 19 hours
            // is too soon and 20 hours 1 minute is enough. A noRetry row that was never tried is
            // still due.
            var due = new[] { Row(), Row(noRetry: 1), Row(attempts: 1, minutesAgo: 11), Row(attempts: 2, minutesAgo: 121), Row(attempts: 3, minutesAgo: 20 * 60 + 1) };
            Row(attempts: 1, minutesAgo: 9);
            Row(attempts: 2, minutesAgo: 119);
            Row(attempts: 3, minutesAgo: 19 * 60);
            // After four attempts a row stays held back even 10000 minutes later.
            Row(attempts: 4, minutesAgo: 10000);
            // Once tried, a noRetry row is not taken again.
            Row(attempts: 1, minutesAgo: 60, noRetry: 1);
            Row(completed: true);
            // Excluded because Model asks for Customer rows only, not because of its state.
            Row(ExternalSyncObjectType.Invoice);
            // Assert.Equal on the sequences also requires the due rows in insertion order.
            Assert.Equal(due, Due().Select(x => x.Id));
        }

        /// <summary>
        /// A test export that records each row id it is given. It throws for the write-back id
        /// "fail" and otherwise returns itself as the result, with DebugData "sent". It applies to
        /// every row.
        /// </summary>
        class Export : BaseExport, IExternalSyncExportResult
        {
            public List<int> Sent = new();
            protected override int ExternalSyncType => 0;
            public override bool AppliesTo(IExternalSyncModelResult model) => true;
            public override IExternalSyncExportResult Execute(ExternalSyncConfig config, IExternalSyncModelResult row)
            {
                Sent.Add(row.Id);
                return row.WriteBackId == "fail" ? throw new Exception("down") : this;
            }
            public string DebugData => "sent";
            public int? ReadBackId => null;
            public Guid? GuidId => null;
            public string UpdateId => null;
        }

        [Fact]
        public void ExportCountsTheAttemptAndHoldsAFailedRowBack()
        {
            int ok = Row(), failed = Row(writeBack: "fail");
            var export = new Export();
            var handler = new ExportHandler(_service, NullLogger<ExportHandler>.Instance, new IExport[] { export }, new ExternalSyncConfig { Company = _company });
            // Changes is true because the ok row completed, even though the other row failed.
            Assert.True(handler.Run().Changes);
            object Col(int id, string column) => Db.Scalar($"select {column} from external_sync where id = @p0", id);
            // Both rows counted one attempt before the export ran. Only the ok row stored the
            // debug data, and the failed row's error starts with the exception message.
            Assert.Equal((1, 1, "sent", "down"), ((int)Col(ok, "int_attempts"), (int)Col(failed, "int_attempts"), Col(ok, "str_debugdata"), ((string)Col(failed, "str_error")).Split('\n')[0]));
            Assert.Equal((true, false), (Col(ok, "time_completed") != null, Col(failed, "time_completed") != null));
            // The second run sends nothing: the ok row is completed, and the failed row was just
            // tried once, so its retry wait has not passed.
            Assert.False(handler.Run().Changes);
            // Each row was sent exactly once across both runs.
            Assert.Equal(new[] { ok, failed }, export.Sent);
        }

        [Fact]
        public void NewerRowIsTheNextOneWithTheSameWriteBackId()
        {
            var first = Row(writeBack: "w");
            Row(writeBack: "x");
            Row(ExternalSyncObjectType.Invoice, writeBack: "w");
            var blank = Row();
            // The newer row for "first" is this one. Rows with another write-back id, or of
            // another object type with the same id, are skipped.
            var second = Row(writeBack: "w");
            Row();
            var rows = Due();
            Assert.Equal(second, _service.GetNewerExternalSyncId(rows.Single(x => x.Id == first)));
            // The latest "w" row has no newer row.
            Assert.Null(_service.GetNewerExternalSyncId(rows.Single(x => x.Id == second)));
            // A row with no write-back id gets null, even though a later blank row exists.
            Assert.Null(_service.GetNewerExternalSyncId(rows.Single(x => x.Id == blank)));
        }
    }
}
