using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Tests
{
    /// <summary>
    /// Each job runs through the program's strategy against a LocalServer standing in for eAccounting (Parameter1)
    /// and its identity server (Parameter4). The stored token has expired, so every run first refreshes it.
    /// The payroll jobs (443 and the salary report export) call fixed VLS hosts and are not run here.
    /// </summary>
    public class VismaEEkonomiTests
    {
        readonly int _company = BitConverter.ToInt32(Guid.NewGuid().ToByteArray(), 0) & int.MaxValue;
        readonly List<string> _requests = new List<string>();

        object Sql(string sql, params object[] values) => Row(sql, values)?[0];

        object[] Row(string sql, params object[] values)
        {
            using (var conn = new SqlConnection(ProgramServices.Dsn))
            {
                conn.Open();
                var cmd = new SqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("@c", _company);
                for (var i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                using (var reader = cmd.ExecuteReader())
                {
                    if (!reader.Read()) return null;
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    return row;
                }
            }
        }

        IExternalSyncResult Run(int resourceType, Func<HttpListenerContext, string> answer)
        {
            Sql("insert into external_sync_token (int_company, str_name, str_data, time_created, time_modified) values (@c, 'vismaonline', @p0, @p1, @p1)",
                "{\"access_token\":\"old\",\"refresh_token\":\"r1\",\"expires_in\":0}", DateTime.Now);
            using (var server = new LocalServer(c =>
            {
                var body = LocalServer.Body(c);
                lock (_requests) _requests.Add($"{c.Request.HttpMethod} {c.Request.Url.PathAndQuery} {c.Request.Headers["Authorization"]} {body}");
                LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath == "/connect/token" ? "{\"access_token\":\"fresh\",\"refresh_token\":\"r2\",\"expires_in\":3600}" : answer(c));
            }))
            {
                var url = server.Url.TrimEnd('/');
                var config = new ExternalSyncConfig { ResourceType = resourceType, Company = _company, Parameter1 = url, Parameter2 = "id", Parameter3 = "secret", Parameter4 = url };
                var result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
                Assert.Contains("POST /connect/token Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("id:secret")) + " grant_type=refresh_token&refresh_token=r1", _requests);
                return result;
            }
        }

        static string Page(string rows) => "{\"Meta\":{\"CurrentPage\":1,\"TotalNumberOfPages\":1},\"Data\":[" + rows + "]}";

        [Fact]
        public void ArticleImportStoresEachArticleWithItsAccountCoding()
        {
            var guid = Guid.NewGuid();
            var result = Run(268, c => c.Request.Url.AbsolutePath == "/v2/articles"
                ? Page("{\"Id\":\"" + guid + "\",\"Number\":\"A1\",\"Name\":\"Hammer\",\"CodingId\":\"k1\",\"PurchasePrice\":12.5}")
                : "{\"VatRatePercent\":0.25,\"DomesticSalesSubjectToVatAccountNumber\":3001}");
            Assert.True(result.Changes);
            Assert.Contains("GET /v2/articleaccountcodings/k1 Bearer fresh ", _requests);
            var row = Row("select str_no, str_name, dec_pricebuy, dec_vatpercent, str_salesaccount, guid_id from imported_article where int_company = @c");
            Assert.Equal(("A1", "Hammer", 12.5m, 25m, "3001", guid), ((string)row[0], (string)row[1], Convert.ToDecimal(row[2]), Convert.ToDecimal(row[3]), (string)row[4], (Guid)row[5]));
        }

        [Fact]
        public void CustomerExportPostsTheCustomerAndCompletesTheRow()
        {
            var id = Sql("insert into external_sync (int_company, int_objecttype, str_data, time_created) output inserted.id values (@c, 0, @p0, @p1)",
                "<str_assigner>Bygg AB</str_assigner><str_corporateno>5561234567</str_corporateno><int_buildservice>1</int_buildservice>", DateTime.Now);
            Run(281, c => c.Request.HttpMethod == "GET" ? Page("{\"Id\":\"t30\",\"NumberOfDays\":30}") : "{\"CustomerNumber\":\"K77\"}");
            var post = _requests.Find(r => r.StartsWith("POST /v2/customers Bearer fresh "));
            Assert.Contains("\"SE556123456701\"", post);
            Assert.Contains("\"t30\"", post);
            Assert.Equal("K77", Sql("select str_updateid from external_sync where id = @p0 and time_completed is not null", id));
        }

        [Fact]
        public void InvoiceReadbackStoresTheInvoiceNumberOnThePreInvoice()
        {
            var draft = Guid.NewGuid();
            var preInvoice = Sql("insert into preinvoice (int_documentno) output inserted.id values (0)");
            var id = Sql("insert into external_sync (int_company, int_objecttype, int_readback, guid_id, int_writebackid, time_created) output inserted.id values (@c, 2, 1, @p0, @p1, @p2)", draft, preInvoice.ToString(), DateTime.Now);
            Assert.True(Run(287, c => Page("{\"Id\":\"x\",\"InvoiceNumber\":5001}")).Changes);
            Assert.Contains(_requests, r => r.StartsWith("GET /v2/customerinvoices?") && r.Contains(draft.ToString()));
            Assert.Equal(5001, Sql("select int_documentno from preinvoice where id = @p0", preInvoice));
            Assert.Equal(0, Sql("select int_readback from external_sync where id = @p0", id));
        }
    }
}
