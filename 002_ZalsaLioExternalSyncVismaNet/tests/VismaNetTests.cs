using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Oauth2;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.Import.Verifications;
using Config = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;

namespace ZalsaLio.ExternalSync.VismaNet.Tests
{
    /// <summary>The jobs as the program joins them (the container's strategy picks the factory). The OAuth token comes from
    /// connect.visma.com, fixed in Oauth2Credentials with no setting, so a job that calls the API runs with its own
    /// VismaNetApiClient over a local bearer instead of VismaConnect, against a LocalServer at the config's Parameter1.</summary>
    public class VismaNetTests
    {
        static readonly Random Rnd = new Random();
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);
        static IExternalSync Create(Config c) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(c);

        class LocalBearer : IAuthenticationConfiguration, IAuthentication
        {
            public string Url => null; public string ClientId => null; public string ClientSecret => null; public string Username => null; public string Password => null;
            public IAuthentication AuthenticationMethod => this;
            public Task<HttpClient> Authenticate(HttpClient client)
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", "T");
                return Task.FromResult(client);
            }
        }

        [Fact]
        public void VerificationsImportEachLineAsAVoucherExceptExcludedBatchesAndAccounts()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var log = new List<string>();
            const string sub = "\"subaccount\":{\"segments\":[{\"segmentId\":1,\"segmentValue\":\"PC\"},{\"segmentId\":2,\"segmentValue\":\"1020\"}]}";
            using (var api = new LocalServer(c =>
            {
                lock (log) log.Add(c.Request.Url.PathAndQuery.Split('&')[0] + " " + c.Request.Headers["Authorization"]);
                LocalServer.Reply(c, 200, "[{\"batchNumber\":\"10\",\"journalTransactionLines\":[{\"accountNumber\":\"1510\"}],\"metadata\":{\"totalCount\":2}},"
                    + "{\"batchNumber\":\"100\",\"transactionDate\":\"2024-03-05T00:00:00\",\"financialPeriod\":\"202403\",\"metadata\":{\"totalCount\":2},\"journalTransactionLines\":["
                    + "{\"lineNumber\":1,\"accountNumber\":\"2640\",\"debitAmount\":30," + sub + "},"
                    + "{\"lineNumber\":2,\"accountNumber\":\"1510\",\"description\":\"Kund\",\"referenceNumber\":\"5001\",\"module\":\"ModuleAR\",\"transactionType\":\"INV\",\"debitAmount\":150,\"debitAmountInCurrency\":15," + sub + "}]}]");
            }))
            {
                var config = new Config { ResourceType = 375, Company = company, Parameter1 = api.Url + "API", Parameter5 = "2640", Parameter6 = "5-15", Parameter10 = "2", Parameter11 = "1", Sync = DateTime.Now.AddDays(-1) };
                Assert.IsType<ImportVerifications>(Create(config));
                var job = new ImportVerifications(new ImportVerificationsConfig(config), new VismaNetApiClient(new LocalBearer()),
                    ProgramServices.Services.Value.GetRequiredService<IImportedVoucherService>(), ProgramServices.Services.Value.GetRequiredService<IProjectSegmentsParser>());
                Assert.True(job.Run().Changes);
            }
            Assert.Equal(new[] { "/API/v2/journaltransaction?pageNumber=1 Bearer T" }, log);
            using (var db = Db())
            {
                var v = db.ImportedVoucher.Single(x => x.CompanyId == company);
                Assert.Equal(("F", 5001, 100, 2, "1510", "24", "2024-03-05"), (v.Type, v.DocumentNumber.Value, v.int_verification.Value, v.RowId.Value, v.AccountNumber, v.YearId, v.Date));
                Assert.Equal((150m, 15m, "1020", "PC", "INVOICE"), (v.Sum.Value, v.Debit.Value, v.Project, v.Dimension3, v.ReferenceType));
            }
        }

        [Fact]
        public void ExportLeavesCustomerUpdatesQueuedAndSkipsSupplierInvoiceChangesUnlessParameter17IsSet()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            ZalsaLio.EntityFramework.ExternalSync queue(int type) => new ZalsaLio.EntityFramework.ExternalSync { int_company = company, int_objecttype = type, str_updateid = "C7", WriteBackId = "1", str_data = "<int_status>2</int_status>", int_attempts = 0, int_noretry = 0, time_created = DateTime.Now };
            ZalsaLio.EntityFramework.ExternalSync customer = queue(0), invoice = queue(3);
            using (var db = Db()) { db.ExternalSyncs.Add(customer); db.ExternalSyncs.Add(invoice); db.SaveChanges(); }
            var log = new List<string>();
            using (var api = new LocalServer(c => { lock (log) log.Add(c.Request.Url.PathAndQuery); }))
                Assert.True(Create(new Config { ResourceType = 376, Company = company, Parameter1 = api.Url + "API" }).Run().Changes);
            Assert.Empty(log);
            using (var db = Db())
            {
                Assert.Null(db.ExternalSyncs.Single(x => x.id == customer.id).time_completed);
                var sent = db.ExternalSyncs.Single(x => x.id == invoice.id);
                Assert.NotNull(sent.time_completed);
                Assert.Contains("parameter 17 is not 1", sent.str_debugdata);
            }
        }
    }
}
