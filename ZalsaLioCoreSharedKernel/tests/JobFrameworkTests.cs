/*
 * Unit tests with in-memory doubles. They check that BackgroundWorkerStartup starts workers, that
 * ExternalSyncStrategy picks the factory whose AppliesTo matches the ResourceType, and the export
 * path from BaseExternalSyncFactory through ExportHandler. That path is checked through the
 * ordered update calls the fake service records.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.Tests
{
    public class JobFrameworkTests
    {
        class Worker : IBackgroundWorker
        {
            public int Started;
            public TimeSpan Interval => TimeSpan.Zero;
            public void Start() => Started++;
        }

        class Sync : BaseExternalSync
        {
            /// <summary>
            /// Reports changes and sets the sync key through the builder callback, so the test can
            /// read both back from the result.
            /// </summary>
            public override IExternalSyncResult Run() => CompletedWithChanges(x => x.SyncKey("k"));
        }

        class Factory : IExternalSyncFactory
        {
            public int Type;
            public bool AppliesTo(ExternalSyncConfig c) => c.ResourceType == Type;
            public IExternalSync Create(ExternalSyncConfig c) => new Sync();
        }

        [Fact]
        public void StartAllStartsEveryWorker()
        {
            var workers = new[] { new Worker(), new Worker() };
            new BackgroundWorkerStartup(workers).StartAll();
            // Each worker was started exactly once.
            Assert.All(workers, w => Assert.Equal(1, w.Started));
        }

        [Fact]
        public void StrategyCreatesTheSyncOfTheFactoryThatApplies()
        {
            var strategy = new ExternalSyncStrategy(new IExternalSyncFactory[] { new Factory { Type = 1 }, new Factory { Type = 2 } });
            // ResourceType 2 picks the second factory, and its Sync's result carries the changes
            // flag and the key.
            var result = strategy.Create(new ExternalSyncConfig { ResourceType = 2 }).Run();
            Assert.True(result.Changes);
            Assert.Equal("k", result.SyncKey);
            // A type that no factory takes gives null from Create rather than an exception.
            Assert.Null(strategy.Create(new ExternalSyncConfig { ResourceType = 3 }));
        }

        class Row : IExternalSyncModelResult
        {
            public int Id { get; set; }
            public int? CompanyId => 5;
            public ExternalSyncObjectType ObjectType { get; set; }
            public string WriteBackId => null;
            public string UpdateId => null;
            public XDocument Data => new XDocument();
            public bool IsUpdate() => false;
        }

        /// <summary>
        /// A fake service that records each update as a string. Rows come back only when the
        /// query's company is 5 and only for the requested object types, so the config must carry
        /// Company 5. Errors keep just their first line, trimmed.
        /// </summary>
        class Service : IExternalSyncService
        {
            public List<IExternalSyncModelResult> Rows = new();
            public List<string> Calls = new();
            public IEnumerable<ExternalSyncReadBack> GetReadBacks(int companyId) => null;
            public void ReadBackCompleted(int readbackId) { }
            public IEnumerable<IExternalSyncModelResult> GetExternalSyncsToExecute(IExternalSyncModel model) => Rows.Where(x => model.CompanyId == 5 && model.ExternalSyncObjectTypes.Contains(x.ObjectType));
            public XElement GetData(int externalSyncId) => null;
            public IEnumerable<int> GetAttachments(int externalSyncId) => null;
            public int? GetNewerExternalSyncId(IExternalSyncModelResult model) => null;
            public void UpdateExecuted(IExternalSyncExecutedModel model) => Calls.Add($"executed {model.Id}");
            public void UpdateCompleted(IExternalSyncCompletedModel model) => Calls.Add($"completed {model.Id} {model.DebugData}");
            public void Error(IExternalSyncErrorModel model) => Calls.Add($"error {model.Id} {model.Error.Split('\n')[0].Trim()}");
        }

        class Export : BaseExport, IExternalSyncExportResult
        {
            /// <summary>
            /// Matches the factory's type, so BaseExport's default AppliesTo(config) keeps this
            /// export when Create filters.
            /// </summary>
            protected override int ExternalSyncType => 376;
            public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.Customer;
            /// <summary>
            /// Row 2 throws, so the test sees the error path next to a success.
            /// </summary>
            public override IExternalSyncExportResult Execute(ExternalSyncConfig config, IExternalSyncModelResult row) => row.Id == 2 ? throw new Exception("down") : this;
            public string DebugData => "sent";
            public int? ReadBackId => null;
            public Guid? GuidId => null;
            public string UpdateId => null;
        }

        class ExportsFactory : BaseExternalSyncFactory
        {
            public ExportsFactory(IExternalSyncService s) : base(s, NullLogger<ExportHandler>.Instance, new IExport[] { new Export() }) { }
            protected override int ExternalSyncType => 376;
        }

        [Fact]
        public void ExportFactoryCompletesExportedRowsAndStoresErrors()
        {
            var service = new Service();
            // Row 3 is an Invoice. ExportHandler.Run asks for every object type, so the service
            // returns it, but Export.AppliesTo(model) rejects it. No export runs for it and no
            // call is recorded.
            service.Rows.AddRange(new[] { new Row { Id = 1, ObjectType = ExternalSyncObjectType.Customer }, new Row { Id = 2, ObjectType = ExternalSyncObjectType.Customer }, new Row { Id = 3, ObjectType = ExternalSyncObjectType.Invoice } });
            var factory = new ExportsFactory(service);
            var config = new ExternalSyncConfig { ResourceType = 376, Company = 5 };

            // 350 differs from the factory's 376.
            Assert.False(factory.AppliesTo(new ExternalSyncConfig { ResourceType = 350 }));
            // Changes is true because row 1 completed; row 2's failure does not clear the flag.
            Assert.True(factory.Create(config).Run().Changes);
            // Each row is marked executed before its export runs, then marked completed or given
            // the error. Row 3 never appears.
            Assert.Equal(new[] { "executed 1", "completed 1 sent", "executed 2", "error 2 down" }, service.Calls);
        }
    }
}
