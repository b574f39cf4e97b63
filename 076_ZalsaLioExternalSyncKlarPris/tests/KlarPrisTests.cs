using System;
using System.IO;
using System.Linq;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Container;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Encryption;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.KlarPris.Tests
{
    public class KlarPrisTests
    {
        static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL") ?? throw new Exception("MELRORO_TEST_SQL is not set");

        /// <summary>The container's strategy picks the factory for the config, as the program's sync loop does; a LocalServer
        /// stands in for the price database's API.</summary>
        [Fact]
        public void WholesalerImportAddsEachWholesalerOnceAsArticleSupplierAndCategory()
        {
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "melroro.ini"), new IniFileEncryption().Encrypt(Dsn + Environment.NewLine + "1"), Encoding.Default);
            var strategy = Startup.Create("test").Services.GetRequiredService<IExternalSyncStrategy>();
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                foreach (var name in new[] { "article_supplier", "article_category" }.Where(n => !db.object_property.Any(x => x.str_name == n)))
                    db.object_property.Add(new object_property { str_name = name });
                db.SaveChanges();
            }
            var id = new Random().Next(100000, int.MaxValue);
            using (var api = new LocalServer(c => LocalServer.Reply(c, c.Request.Url.AbsolutePath == "/api/GetCustomerWholesalers" && c.Request.QueryString["apikey"] == "k&1" && c.Request.QueryString["token"] == "t"
                ? 200 : 404, "[{\"Id\":" + id + ",\"Name\":\"W" + id + "\"}]")))
            {
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 384, Parameter1 = api.Url + "api/", Parameter2 = "k&1", Parameter3 = "t" };
                Assert.True(strategy.Create(config).Run().Changes);
                Assert.False(strategy.Create(config).Run().Changes);
            }
            using (var db = Entities.ConnectToSqlServer(Dsn))
            {
                var rows = db.object_value.Where(x => x.str_parameter == "supplieridentification=" + id).ToList();
                Assert.Equal(new[] { "article_category", "article_supplier" }, rows.Select(r => db.object_property.First(p => p.id == r.int_property).str_name).OrderBy(n => n));
                Assert.All(rows, r => Assert.Equal("W" + id, r.str_name));
            }
        }
    }
}
