using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Xunit;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using ZalsaLio.ExternalSync.BL.Import.Articles;

namespace ZalsaLio.ExternalSync.BL.Tests
{
    /// <summary>Jobs as the program's container joins them, against the database README's test command starts.
    /// The REST API's host is named in the code with no setting, so imports are fed below the HTTP call (this class
    /// answers each GET with the JSON for its path); exports go through the SDK stand-in to a LocalServer.</summary>
    public class BLTests : IBjornLundenApiClient
    {
        readonly int _company = Db.Random.Next(1000000, int.MaxValue);
        readonly Dictionary<string, string> _api = new();

        public Task<T> Get<T>(Endpoint e) => Task.FromResult(JsonConvert.DeserializeObject<T>(_api[e.TopPath]));
        public Task<IEnumerable<T>> List<T>(Endpoint e) => Get<IEnumerable<T>>(e);
        public Task<IEnumerable<T>> ListWithPaging<T>(Endpoint e) => Get<IEnumerable<T>>(e);
        public Task<T> Post<T>(string url, HttpContent request) => throw new NotSupportedException();
        public Task<T> Post<TRequest, T>(string url, TRequest request) => throw new NotSupportedException();
        public Task<T> Post<T>(string url) => throw new NotSupportedException();
        public Task<T> Upload<T>(string url, byte[] bytes, string fileName) => throw new NotSupportedException();

        static IExternalSync Create(ExternalSyncConfig config) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config);

        [Fact]
        public void ArticleImportStoresEachArticleWithTheCompanysRateForItsVatCode()
        {
            var config = new ExternalSyncConfig { ResourceType = 255, Company = _company };
            Assert.IsType<ImportArticlesIntegration>(Create(config));
            _api["details"] = "{\"vatInfo\":{\"vat1percentage\":\"25\",\"vatLess\":false}}";
            _api["article"] = "[{\"id\":\"A1\",\"name\":\"Skruv\",\"costPrice\":2.5,\"vatCode\":\"1\",\"account\":\"3001\"},{\"id\":\"A2\",\"vatCode\":\"9\",\"account\":\" \"}]";

            Assert.True(new ImportArticlesIntegration(new ImportArticlesConfig(config), this, ProgramServices.Services.Value.GetRequiredService<IImportedArticleService>()).Run().Changes);

            object Col(string no, string column) => Db.Scalar($"select {column} from imported_article where int_company = @p0 and str_no = @p1", _company, no);
            Assert.Equal(("Skruv", 2.5m, 25m, "3001"), (Col("A1", "str_name"), Convert.ToDecimal(Col("A1", "dec_pricebuy")), Convert.ToDecimal(Col("A1", "dec_vatpercent")), Col("A1", "str_salesaccount")));
            Assert.Equal((0m, 0m, null), (Convert.ToDecimal(Col("A2", "dec_pricebuy")), Convert.ToDecimal(Col("A2", "dec_vatpercent")), Col("A2", "str_salesaccount")));
        }

        [Fact]
        public void ExportSendsQueuedCustomersThroughTheSdkAndHoldsBackARejectedSupplier()
        {
            var log = new List<string>();
            using var api = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                lock (log) log.Add($"{c.Request.HttpMethod} {path} {c.Request.Headers["User-Key"]} {LocalServer.Body(c)}");
                LocalServer.Reply(c, 200, path.EndsWith("token") ? "{\"access_token\":\"t\"}" : path.EndsWith("clients") ? "[{\"publicKey\":\"pk\"}]" : "{\"id\":\"K1\"}");
            });
            BlInfoApiWrapper.SessionFactory.BaseUrl = api.Url.TrimEnd('/');
            int Row(ExternalSyncObjectType type, string data, string updateId = null) => Db.Insert("external_sync", "int_company,int_objecttype,str_data,str_updateid", _company, (int)type, data, updateId);
            var created = Row(ExternalSyncObjectType.Customer, "<str_assigner>Acme</str_assigner><str_pricelist>3</str_pricelist>");
            var updated = Row(ExternalSyncObjectType.Customer, "<str_no>K7</str_no><str_assigner>Acme AB</str_assigner>", "K7");
            var rejected = Row(ExternalSyncObjectType.Supplier, "<str_number>123456789</str_number>");

            Create(new ExternalSyncConfig { ResourceType = 282, Company = _company, Parameter1 = "id", Parameter2 = "secret", Parameter3 = "pk" }).Run();

            object Col(int id, string column) => Db.Scalar($"select {column} from external_sync where id = @p0", id);
            Assert.Equal(("K1", true, true, false), (Col(created, "str_updateid"), Col(created, "time_completed") != null, Col(updated, "time_completed") != null, Col(rejected, "time_completed") != null));
            Assert.NotNull(Col(rejected, "str_error"));
            Assert.Contains(log, l => l.StartsWith("POST /bla-api/v1/sp/customer pk {") && l.Contains("\"name\":\"Acme\",") && l.Contains("\"pricelist\":3"));
            Assert.Contains("PUT /bla-api/v1/sp/customer/K7 pk {\"id\":\"K7\",\"name\":\"Acme AB\"}", log);
            Assert.DoesNotContain(log, l => l.Contains("sp/supplier"));
        }
    }
}
