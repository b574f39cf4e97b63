/*
 * Tests the web-shop import and export jobs. Each case picks a factory by resource type through
 * the program's container, points it at a LocalServer with token tok, and checks the stored work
 * orders or the requests sent. An import must store the fetched item with its external reference,
 * system and site, then post the new id back. An export must send a status only for the finished
 * order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.TelvaVio.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory) against a LocalServer
    /// standing in for the web-shop API (form POSTs); every request is logged as "path body".</summary>
    public class TelvaVioTests
    {
        static readonly Random Rnd = new Random();
        /// <summary>
        /// Each call opens a new context that the caller disposes.
        /// </summary>
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);

        /// <summary>Lists answer with the one item (order items with one article), edits with errorcode 0.</summary>
        static IExternalSyncResult Run(int type, int company, string item, List<string> log)
        {
            using (var api = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                lock (log) log.Add(path + " " + LocalServer.Body(c));
                // items/fetchlist is tested first because that path also ends with fetchlist. The
                // order item list carries an article count of 2.
                LocalServer.Reply(c, 200, path.EndsWith("items/fetchlist") ? "{\"errorcode\":\"0\",\"message\":[{\"item\":{\"articlecount\":\"2\",\"articleproduct\":\"Stol\",\"pieceprice\":null}}]}"
                    : path.EndsWith("fetchlist") ? "{\"errorcode\":\"0\",\"message\":[{\"item\":" + item + "}]}" : "{\"errorcode\":\"0\"}");
            }))
            {
                // Parameter1 is the server URL, and Parameter2 is the token that shows up as
                // key=tok in the logged bodies. Sync is set to yesterday.
                var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, Parameter1 = api.Url, Parameter2 = "tok", Sync = DateTime.Today.AddDays(-1) };
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Theory]
        [InlineData(300, "telvavio", "{\"f_id\":\"F\",\"deliveryobject\":\"Vita skolan (123)\",\"deliveryaddress\":\"Skolgatan 1\",\"pickupslotdate\":\"2021-05-26\"}", "Skolgatan 1", "/webshoporder/edit/F externalbusinessid={0}&key=tok")]
        [InlineData(320, "telvavioPickUpFurniture", "{\"f_id\":\"F\",\"companyname\":\"Skolan\",\"address\":\"Skolgatan 1\"}", "Skolan, Skolgatan 1", "/pickupfurniture/edit/F key=tok&externalbusinessid={0}&status=3")]
        [InlineData(319, "telvavioRearrangement", "{\"f_id\":\"F\",\"companyname\":\"Skolan\",\"address\":\"Skolgatan 1\"}", "Skolan, Skolgatan 1", "/rearrangements/edit/F externalbusinessid={0}&key=tok")]
        public void ImportStoresEachItemAndSendsItsNewIdBack(int type, string system, string item, string site, string edit)
        {
            // A random company lets Single find only this run's work order.
            int company = Rnd.Next(100000, int.MaxValue);
            var log = new List<string>();
            Assert.True(Run(type, company, item, log).Changes);
            using (var db = Db())
            {
                var wo = db.Workorder.Single(x => x.CompanyId == company);
                Assert.Equal(("F", system, site), (wo.ExternalReference, wo.ExternalSystem, wo.WorkingSite));
                // The edit request is the last one logged, with {0} filled by the new work order
                // id.
                Assert.Equal(string.Format(edit, wo.Id), log.Last());
                // Only the 300 case carries a pickupslotdate, checked as Start, and an
                // articlecount of 2, checked as the manual preinvoice line quantity.
                if (type != 300) return;
                Assert.Equal(new DateTime(2021, 5, 26), wo.Start);
                Assert.Equal(2m, db.preinvoice_line_manual.Single(x => x.int_workorder == wo.Id).dec_quantity);
            }
        }

        [Theory]
        [InlineData(301, "telvavio", "/webshoporder/edit/R orderstatusid=7&key=tok")]
        [InlineData(321, "telvavioPickUpFurniture", "/pickupfurniture/edit/R status=5&key=tok")]
        [InlineData(322, "telvavioRearrangement", "/rearrangements/edit/R status=2&key=tok")]
        public void ExportSendsTheStatusOfChangedFinishedOrders(int type, string system, string edit)
        {
            int company = Rnd.Next(100000, int.MaxValue);
            // Each order is modified a minute from now, after the Sync time of yesterday, and is
            // then given its status.
            Workorder order(string reference, WorkorderStatus status) { var w = Workorder.Create(company, x => { x.ExternalSystem = system; x.ExternalReference = reference; x.Modified = DateTime.Now.AddMinutes(1); }); w.SetStatus(status); return w; }
            using (var db = Db()) { db.Workorder.Add(order("R", WorkorderStatus.Canceled)); db.Workorder.Add(order("O", WorkorderStatus.Ongoing)); db.SaveChanges(); }
            var log = new List<string>();
            Assert.True(Run(type, company, null, log).Changes);
            // Exactly one request is sent: the edit for the canceled R. The ongoing O is not sent,
            // and no list is fetched.
            Assert.Equal(new[] { edit }, log);
        }
    }
}
