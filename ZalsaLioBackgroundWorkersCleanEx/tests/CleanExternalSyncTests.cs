/*
 * Tests the external-sync cleanup two ways. A database test checks which rows the repository
 * deletes. A stub service checks that the worker deletes only inside its early-morning time
 * window.
 */
using System;
using System.Threading;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.ExternalSync;

namespace ZalsaLio.BackgroundWorkers.CleanExternalSync.Tests
{
    public class CleanExternalSyncTests
    {
        [Fact]
        public void OnlyCompletedSyncsOlderThan18MonthsOfPurgeableTypesAreDeleted()
        {
            // 19 months back is past the 18-month cut-off.
            var old = DateTime.Now.AddMonths(-19);
            int Add(int type, DateTime created, DateTime? completed) => Db.Insert("external_sync", "int_objecttype, time_created, time_completed", type, created, completed);
            var purged = Add(1, old, old);
            // Each kept row misses one condition: type 2 is not purgeable, a null completion time
            // means not completed, and a row created 17 months ago is too recent.
            var kept = new[] { Add(2, old, old), Add(1, old, null), Add(1, DateTime.Now.AddMonths(-17), old) };

            new CleanExternalSyncsService(new ExternalSyncRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn })).DeleteExternalSyncs(1000);

            Assert.Equal(0, Db.Scalar("select count(*) from external_sync where id = @p0", purged));
            Assert.Equal(3, Db.Scalar("select count(*) from external_sync where id in (@p0, @p1, @p2)", kept[0], kept[1], kept[2]));
        }

        /// <summary>
        /// 04:30 deletes and 04:31 does not, so the end of the window is inclusive.
        /// </summary>
        [Theory]
        [InlineData("04:30", true)]
        [InlineData("04:31", false)]
        public void TheWorkerDeletesOnlyBetween0400And0430(string now, bool deletes)
        {
            var service = new Service { Now = TimeSpan.Parse(now) };

            new CleanExternalSyncWorker(service, NullLogger<CleanExternalSyncWorker>.Instance).Start();

            // The wait shows the worker has read the clock. The short sleep gives it time to call
            // the delete.
            Assert.True(service.Asked.Wait(5000));
            Thread.Sleep(300);
            // Chunk stays 0 when DeleteExternalSyncs is never called.
            Assert.Equal(deletes ? 1000 : 0, service.Chunk);
        }

        /// <summary>
        /// Stub that returns a fixed time and records the chunk size it is asked to delete.
        /// </summary>
        class Service : ICleanExternalSyncsService
        {
            public TimeSpan Now;
            public int Chunk;
            public readonly ManualResetEventSlim Asked = new ManualResetEventSlim();
            public void DeleteExternalSyncs(int chunkSize) => Chunk = chunkSize;
            public TimeSpan GetCurrentTime() { Asked.Set(); return Now; }
        }
    }
}
