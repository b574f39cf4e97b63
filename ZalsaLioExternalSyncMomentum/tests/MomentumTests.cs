/*
 * Runs the Momentum file-drop import (326) and export (327) through the container's strategy, on a
 * temp folder named after a random company. The import reads XML fault reports from the Parameter1
 * folder and makes a work order from an active one. It moves each file into a processed, ignored
 * or error subfolder. The export writes one feedback XML file per changed Momentum work order.
 * Each test deletes its folder at the end.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.Momentum.Tests
{
    /// <summary>Runs each job as the program does (the container's strategy picks the factory) on a temp drop folder.</summary>
    public class MomentumTests
    {
        static readonly Random Rnd = new Random();
        static Entities Db() => Entities.ConnectToSqlServer(ProgramServices.Dsn);
        /// <summary>
        /// Sync is set an hour back, and the export test's orders are modified after it. p2 and p3
        /// feed Parameter2 and Parameter3.
        /// </summary>
        static IExternalSyncResult Run(int type, int company, string dir, string p2 = null, string p3 = null) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>()
            .Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = type, Company = company, Parameter1 = dir, Parameter2 = p2, Parameter3 = p3, Sync = DateTime.Now.AddHours(-1) }).Run();
        /// <summary>
        /// Builds one order row with its number, status code, room and unit; property, address and
        /// action are fixed.
        /// </summary>
        static string Row(int nr, string status, string room, string unit) => $"<Orderrad><OrderRadNr>{nr}</OrderRadNr><Fastighet>F1</Fastighet><Adress>Road 1</Adress><UtrymmeText>{room}</UtrymmeText><EnhetText>{unit}</EnhetText><AtgardsText>fix</AtgardsText><OrderstatusKod>{status}</OrderstatusKod></Orderrad>";

        [Fact]
        public void ImportMakesOrdersOfActiveReportsAndSortsTheFilesIntoProcessedIgnoredAndError()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var dir = Path.Combine(Path.GetTempPath(), "momentum" + company);
            Directory.CreateDirectory(dir);
            // a.xml has rows 1 and 3 with codes PÅG and NY and must produce the work order.
            // b.xml's only row is AVSL and must be ignored. c.xml is unclosed XML and must land in
            // error.
            File.WriteAllText(Path.Combine(dir, "a.xml"), $"<Felanmalan><OrderNr>{company}</OrderNr><Anmarkning>Note</Anmarkning>{Row(1, "PÅG", "Kitchen", "Sink")}{Row(3, "NY", "Kitchen", "Tap")}</Felanmalan>");
            File.WriteAllText(Path.Combine(dir, "b.xml"), $"<Felanmalan><OrderNr>1</OrderNr>{Row(1, "AVSL", "Hall", "Door")}</Felanmalan>");
            File.WriteAllText(Path.Combine(dir, "c.xml"), "<Felanmalan>");

            var result = Run(326, company, dir, "P1");

            Assert.True(result.Changes);
            // Each subfolder must hold exactly one file, whose name starts with a, b and c
            // respectively.
            Assert.Equal(new[] { "a", "b", "c" }, new[] { "processed", "ignored", "error" }.Select(x => Path.GetFileName(Directory.GetFiles(Path.Combine(dir, x)).Single()).Substring(0, 1)));
            using (var db = Db())
            {
                var wo = db.Workorder.Single(x => x.CompanyId == company);
                // The reference is the order number, a colon and the row numbers (for example
                // "{company}:1,3"). The description is the note, a blank line, the room, then one
                // "unit: action" line per row.
                Assert.Equal(($"{company}:1,3", "Momentum", "Road 1", "Note\r\n\r\nKitchen\r\nSink: fix\r\nTap: fix".Replace("\r\n", Environment.NewLine)), (wo.ExternalReference, wo.ExternalSystem, wo.WorkingSite, wo.Description));
            }
            Directory.Delete(dir, true);
        }

        [Fact]
        public void ExportWritesAFeedbackFilePerChangedOrderWithAStatusCode()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var dir = Path.Combine(Path.GetTempPath(), "momentum" + company);
            Workorder order(string reference, WorkorderStatus status) { var w = Workorder.Create(company, x => { x.ExternalSystem = "Momentum"; x.ExternalReference = reference; x.Modified = DateTime.Now.AddSeconds(1); }); w.SetStatus(status); return w; }
            // Two Momentum orders, one Completed and one OnHold, both modified after Sync. Only
            // the completed one must get a file.
            using (var db = Db()) { db.Workorder.Add(order("5012:1,3", WorkorderStatus.Completed)); db.Workorder.Add(order("5013:1", WorkorderStatus.OnHold)); db.SaveChanges(); }

            // Parameter2 "Done" must appear as the consumption note and Parameter3 "ART" as the
            // article type.
            Assert.True(Run(327, company, dir, "Done", "ART").Changes);

            // The feedback file name starts with the order number and an underscore.
            var xml = File.ReadAllText(Directory.GetFiles(dir).Single(x => Path.GetFileName(x).StartsWith("5012_")));
            Assert.Single(Directory.GetFiles(dir));
            // Each row number in the reference becomes an OrderRad, and the Completed status comes
            // out as code AVSL.
            Assert.Matches("^<\\?xml version=\"1.0\" encoding=\"utf-8\"\\?><Aterrapportering><OrderNr>5012</OrderNr><OrderRad><OrderRadNr>1</OrderRadNr><OrderstatusKod>AVSL</OrderstatusKod><UtfortDatum>[^<]+</UtfortDatum><Forbrukning><Datum>[^<]+</Datum><ArtikelTyp>ART</ArtikelTyp><Antal>1</Antal><Anmarkning>Done</Anmarkning></Forbrukning></OrderRad><OrderRad><OrderRadNr>3</OrderRadNr>", xml);
            Directory.Delete(dir, true);
        }
    }
}
