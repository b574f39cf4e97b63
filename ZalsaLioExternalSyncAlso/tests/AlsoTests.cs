/*
 * These tests drive SyncHandler.Run against a fake REST service on a loopback port and a SQL
 * Server database named by the MELRORO_TEST_SQL variable. FakeApi logs each request path and
 * answers from a reply function. Each database test saves a config row that points at the fake
 * service, runs the sync and then reads the database back to check the result. A random key goes
 * into every name, so rows left in the shared database by earlier runs don't match the queries.
 * The last test checks the Customer model alone, in memory.
 */
using System;
using Melroro.Tests;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Xunit;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also;
using AlsoCustomer = ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also.Customer;
using Charge = ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also.Charge;

namespace ZalsaLio.ExternalSync.Also.Tests
{
    /// <summary>Stands in for the distributor's REST service on a loopback port; reply null answers 500.</summary>
    sealed class FakeApi : IDisposable
    {
        readonly LocalServer _server;
        public string Url => _server.Url;
        public readonly List<string> Requests = new List<string>();

        public FakeApi(Func<HttpListenerRequest, string> reply) => _server = new LocalServer(c =>
        {
            string body;
            // The lock guards Requests, which the tests read after Run. Because reply is also
            // called inside the lock, replies are produced one at a time.
            lock (Requests) { Requests.Add(c.Request.Url.PathAndQuery); body = reply(c.Request); }
            // A null reply becomes an empty 500, so any path a test does not expect fails on the
            // client side.
            LocalServer.Reply(c, body == null ? 500 : 200, body ?? "");
        });

        public void Dispose() => _server.Dispose();
    }

    public class AlsoTests
    {
        /// <summary>
        /// This is null when the variable is unset, and Db then throws, so the tests fail rather
        /// than skip.
        /// </summary>
        static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");
        static Entities Db() => Entities.ConnectToSqlServer(Dsn ?? throw new Exception("MELRORO_TEST_SQL is not set"));

        static ExternalSyncConfig Config(string url)
        {
            using (var db = Db())
            {
                // The parameters give the service URL, user "u", password "p" and an alarm
                // address; the first test expects that address as the receiver of its mail. The
                // row is saved so that its id can be read back after Run.
                var c = new ExternalSyncConfig { int_resourcetype = 223, str_parameter1 = url, str_parameter2 = "u", str_parameter3 = "p", str_parameter4 = "alarm@test.example" };
                db.ExternalSyncConfigs.Add(c); db.SaveChanges(); return c;
            }
        }

        [Fact]
        public void RunImportsNewChargesAsManualLinesAndMailsUnknownContracts()
        {
            // The ten hex characters make every company, service and article name unique to this
            // run, so the Single queries below find exactly one row.
            var key = Guid.NewGuid().ToString("N").Substring(0, 10);
            int woId;
            using (var db = Db())
            {
                var wo = Workorder.Create(1); db.Workorder.Add(wo);
                // The system salesman is added only when missing, so repeated runs don't create
                // duplicates.
                if (!db.salesman.Any(x => x.str_username == "system")) db.salesman.Add(new Salesman { str_username = "system", str_name = "system" });
                db.SaveChanges(); woId = wo.Id;
            }
            // The first charge points at the new workorder and should become a manual line with
            // unit "GB". The second charge points at contract 999999999, which should end up in a
            // mail instead.
            var json = "[{\"CompanyName\":\"C" + key + "\",\"BillingInterval\":\"3/2026\",\"Charges\":["
                + "{\"AccountId\":1,\"ServiceName\":\"S" + key + "\",\"MaterialNumber\":\"M" + key + "\",\"BillableParameter\":\"Storage quota (GB)\",\"ContractId\":\"" + woId + "\",\"UDRCValue\":2,\"CostsOfUnit\":5,\"SalesPriceOfUnit\":7,\"BillingStartDate\":\"2026-03-01T00:00:00\"},"
                + "{\"AccountId\":2,\"ServiceName\":\"X" + key + "\",\"MaterialNumber\":\"M" + key + "\",\"BillableParameter\":\"CSP licenses\",\"ContractId\":\"999999999\",\"UDRCValue\":1,\"BillingStartDate\":\"2026-03-01T00:00:00\"}]}]";
            // Invoices are returned only when the Authenticate header carries the token from
            // /GetSessionToken, so the test also checks that the token is passed on.
            using (var api = new FakeApi(r => r.Url.AbsolutePath == "/GetSessionToken" ? "\"tok\""
                : r.Url.AbsolutePath == "/getlatestinvoices" && r.Headers["Authenticate"] == "CCPSessionId tok" ? json
                : r.Url.AbsolutePath == "/manualline_priceupdate.asp" ? "ok" : null))
            {
                using (var db = Db())
                {
                    // Old rows are removed so only one system_base_full_url remains. It points at
                    // the fake service, which the check for /manualline_priceupdate.asp below
                    // relies on.
                    db.meta_setting.Where(x => x.str_property == "system_base_full_url").ToList().ForEach(x => db.meta_setting.Remove(x));
                    db.meta_setting.Add(new meta_setting { str_property = "system_base_full_url", str_value = api.Url.TrimEnd('/') });
                    db.SaveChanges();
                }
                var cfg = Config(api.Url);

                SyncHandler.Run(Dsn, cfg);

                using (var db = Db())
                {
                    var saved = db.ExternalSyncConfigs.Single(x => x.id == cfg.id);
                    // A null error and a set time_sync show that the run finished.
                    Assert.Null(saved.str_syncerror);
                    Assert.NotNull(saved.time_sync);
                    var line = db.preinvoice_line_manual.Single(x => x.str_article_no == "M" + key);
                    Assert.Equal(woId, line.int_workorder);
                    Assert.Equal("GB", line.str_unit);
                    // The buy price matches CostsOfUnit 5, not SalesPriceOfUnit 7.
                    Assert.Equal(5m, line.dec_pricebuy);
                    // The price update request must name the id of the line just created.
                    Assert.Contains(api.Requests, x => x.StartsWith("/manualline_priceupdate.asp") && x.Contains("id=" + line.id));
                    var mail = db.email_log.Single(x => x.str_html.Contains("X" + key));
                    // The unknown contract must produce a mail that is not a draft.
                    Assert.False(mail.int_draft_state);
                    Assert.Equal("alarm@test.example", db.email_log_receiver.Single(x => x.int_email_log_id == mail.id).str_receiver);
                }
            }
        }

        [Fact]
        public void RunMailsAChargeWithAnEmptyContractIdInsteadOfStopping()
        {
            var key = Guid.NewGuid().ToString("N").Substring(0, 10);
            // An empty ContractId should be mailed without stopping the run or adding a line.
            var json = "[{\"CompanyName\":\"C" + key + "\",\"BillingInterval\":\"3/2026\",\"Charges\":["
                + "{\"AccountId\":1,\"ServiceName\":\"E" + key + "\",\"MaterialNumber\":\"M" + key + "\",\"BillableParameter\":\"CSP licenses\",\"ContractId\":\"\",\"UDRCValue\":1,\"BillingStartDate\":\"2026-03-01T00:00:00\"}]}]";
            // /manualline_priceupdate.asp is not answered here, so any price update would get a
            // 500.
            using (var api = new FakeApi(r => r.Url.AbsolutePath == "/GetSessionToken" ? "\"tok\"" : r.Url.AbsolutePath == "/getlatestinvoices" ? json : null))
            {
                var cfg = Config(api.Url);

                SyncHandler.Run(Dsn, cfg);

                using (var db = Db())
                {
                    Assert.Null(db.ExternalSyncConfigs.Single(x => x.id == cfg.id).str_syncerror);
                    Assert.False(db.preinvoice_line_manual.Any(x => x.str_article_no == "M" + key));
                    Assert.True(db.email_log.Any(x => x.str_html.Contains("E" + key)));
                }
            }
        }

        [Fact]
        public void RunStoresTheApiErrorOnTheConfig()
        {
            // Every request gets a 500, so the first call fails, and the stored error must name
            // GetSessionToken.
            using (var api = new FakeApi(r => null))
            {
                var cfg = Config(api.Url);
                SyncHandler.Run(Dsn, cfg);
                using (var db = Db())
                    Assert.Contains("GetSessionToken", db.ExternalSyncConfigs.Single(x => x.id == cfg.id).str_syncerror);
            }
        }

        [Fact]
        public void CustomerKeepsTheLargestChargePerAccountOverTheBillingMonth()
        {
            // Account 1 has charges of 1 and 3 units and keeps 3; account 2 keeps 2. "2/2026"
            // gives an end of 28 February. "50 GB" gives unit "GB", and the others get "st".
            var c = new AlsoCustomer { BillingInterval = "2/2026", Charges = new[] {
                new Charge { AccountId = 1, UDRCValue = 1, BillableParameter = "x" },
                new Charge { AccountId = 1, UDRCValue = 3, BillableParameter = "license type=50 GB" },
                new Charge { AccountId = 2, UDRCValue = 2, BillableParameter = "x" } } };
            var charges = c.Charges;
            Assert.Equal(new[] { 3m, 2m }, charges.Select(x => x.UDRCValue));
            Assert.Equal(new DateTime(2026, 2, 28), charges[0].ActualChargeEnd);
            Assert.Equal(new[] { "GB", "st" }, charges.Select(x => x.Unit));
        }
    }
}
