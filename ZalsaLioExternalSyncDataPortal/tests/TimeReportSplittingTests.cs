/*
 * Tests the time report splitting sync (resource type 298) through the container's strategy
 * against the test database. Each test builds a splitting group whose links name a source work
 * order (Type 0) and target work orders (Type 1) with percentage shares. It then adds a report
 * with Status 1 and Split 0 on the source, with lines whose article matches the group name. After
 * a run, copies point back through SplitReference, and the original's Split flag shows whether it
 * was split. Line quantities round up to the precision in the article_unit value linked by
 * int_unit. Zone-based cases add GPS positions and geography shapes for the targets.
 */
using System;
using System.Data.Entity.Spatial;
using ZalsaLio.Core.Types.Enums;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.DataPortal.Tests
{
    /// <summary>Runs the splitting as the program does (the container's strategy, ZalsaLioServices's service and ZalsaLioInfrastructure's repository on the
    /// database stand-in, its geography included).</summary>
    public class TimeReportSplittingTests
    {
        [Fact]
        public void AnApprovedReportIsCopiedToEachTargetWithItsShareRoundedUpToTheUnitPrecisionAndMarkedSplit()
        {
            // A random unit number ties the line's int_unit to this test's article_unit value
            // only.
            int unit = new Random().Next(100000, int.MaxValue);
            Workorder source = Workorder.Create(1), a = Workorder.Create(1), b = Workorder.Create(1);
            var report = new TimeReport { Status = 1, Split = 0 };
            var line = new timereport_line { dec_quantity = 8, int_unit = unit, str_article_no = "h033" };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // The article_unit property is reused if an earlier run created it.
                var property = db.object_property.FirstOrDefault(x => x.str_name == "article_unit") ?? db.object_property.Add(new object_property { str_name = "article_unit" });
                // SkipGeofencing 1 lets the shares apply with no zone check; OverheadSplitSetting
                // 1 lets the targets take the report.
                var split = db.TimeReportSplitting.Add(new EntityFramework.TimeReportSplitting { Name = "h033", Active = 1, OverheadSplitSetting = 1, SkipGeofencing = 1 });
                db.Workorder.AddRange(new[] { source, a, b });
                // Saving here gives the work orders and the group their ids before the links
                // reference them.
                db.SaveChanges();
                // Precision "0,25" (comma decimal) means quarter hours: 8 × 60% = 4.8 rounds up to
                // 5.00, and 8 × 40% = 3.2 rounds up to 3.25.
                db.object_value.Add(new object_value { int_property = property.id, int_no = unit, str_name = "tim", str_parameter = "type=hours&precision=0,25" });
                // Each tuple is (work order, Type, PercentageShare): the source has Type 0 and
                // share 0, and a and b are targets with 60 and 40.
                db.TimeReportSplittingLink.AddRange(new[] { (source, 0, 0), (a, 1, 60), (b, 1, 40) }.Select(x =>
                    new TimeReportSplittingLink { GroupId = split.Id, WorkorderId = x.Item1.Id, Type = x.Item2, PercentageShare = x.Item3 }));
                // Target a gets a shape named after the group, with no geography set.
                db.GeoShapes.Add(new GeoShape { ResourceId = a.Id, Identifier = "h033", Created = DateTime.Now, Modified = DateTime.Now });
                report.WorkorderId = source.Id;
                db.TimeReport.Add(report);
                // The report must be saved to get an Id before the line can point at it.
                db.SaveChanges();
                line.int_timereport = report.Id;
                db.timereport_line.Add(line);
                db.SaveChanges();
            }

            // The config sets only the resource type.
            var result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 298 }).Run();

            Assert.True(result.Changes);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // The original is marked Split 1 after the copies are made.
                Assert.Equal(1, db.TimeReport.Single(x => x.Id == report.Id).Split);
                var copies = db.TimeReport.Where(x => x.SplitReference == report.Id).ToList();
                // Each copy holds one line; the rounded shares add up to 8.25, more than the
                // original 8.
                Assert.Equal(new[] { $"{a.Id} 5.00", $"{b.Id} 3.25" }, copies.OrderBy(x => x.WorkorderId)
                    .Select(x => $"{x.WorkorderId} {db.timereport_line.Single(l => l.int_timereport == x.Id).dec_quantity}"));
            }
        }

        [Fact]
        public void AReportThatNoTargetTakesBecauseOverheadSplittingIsOffStaysUnsplit()
        {
            Workorder source = Workorder.Create(1), a = Workorder.Create(1);
            var report = new TimeReport { Status = 1, Split = 0 };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // Same group shape as the first test but with OverheadSplitSetting 0 and a single
                // target at 100%.
                var split = db.TimeReportSplitting.Add(new EntityFramework.TimeReportSplitting { Name = "h076", Active = 1, OverheadSplitSetting = 0, SkipGeofencing = 1 });
                db.Workorder.AddRange(new[] { source, a });
                db.SaveChanges();
                db.TimeReportSplittingLink.AddRange(new[] { (source, 0, 0), (a, 1, 100) }.Select(x =>
                    new TimeReportSplittingLink { GroupId = split.Id, WorkorderId = x.Item1.Id, Type = x.Item2, PercentageShare = x.Item3 }));
                db.GeoShapes.Add(new GeoShape { ResourceId = a.Id, Identifier = "h076", Created = DateTime.Now, Modified = DateTime.Now });
                report.WorkorderId = source.Id;
                db.TimeReport.Add(report);
                db.SaveChanges();
                // This line has no int_unit, so no precision value applies to it.
                db.timereport_line.Add(new timereport_line { int_timereport = report.Id, dec_quantity = 8, str_article_no = "h076" });
                db.SaveChanges();
            }

            // The result is not checked; only the database state after the run matters.
            ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 298 }).Run();

            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                Assert.Empty(db.TimeReport.Where(x => x.SplitReference == report.Id).ToList());
                // The original keeps Split 0, so it is still unsplit.
                Assert.Equal(0, db.TimeReport.Single(x => x.Id == report.Id).Split);
            }
        }

        [Fact]
        public void AReportOfAnUntrackedResourceIsSplitOverAllTargetsWhenGeofencingIsOn()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>(); // the program's start, geography included
            int unit = new Random().Next(100000, int.MaxValue);
            Workorder source = Workorder.Create(1), a = Workorder.Create(1), b = Workorder.Create(1);
            var report = new TimeReport { Status = 1, Split = 0 };
            var line = new timereport_line { dec_quantity = 8, int_unit = unit, str_article_no = "h033u" };
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var property = db.object_property.FirstOrDefault(x => x.str_name == "article_unit") ?? db.object_property.Add(new object_property { str_name = "article_unit" });
                // SkipGeofencing 0 turns the zone check on, unlike the first test.
                var split = db.TimeReportSplitting.Add(new EntityFramework.TimeReportSplitting { Name = "h033u", Active = 1, OverheadSplitSetting = 1, SkipGeofencing = 0 });
                db.Workorder.AddRange(new[] { source, a, b });
                db.SaveChanges();
                db.object_value.Add(new object_value { int_property = property.id, int_no = unit, str_name = "tim", str_parameter = "type=hours&precision=0,25" });
                db.TimeReportSplittingLink.AddRange(new[] { (source, 0, 0), (a, 1, 60), (b, 1, 40) }.Select(x =>
                    new TimeReportSplittingLink { GroupId = split.Id, WorkorderId = x.Item1.Id, Type = x.Item2, PercentageShare = x.Item3 }));
                db.GeoShapes.Add(new GeoShape { ResourceId = a.Id, Identifier = "h033u", Created = DateTime.Now, Modified = DateTime.Now });
                report.WorkorderId = source.Id;
                db.TimeReport.Add(report);
                db.SaveChanges();
                line.int_timereport = report.Id;
                db.timereport_line.Add(line);
                db.SaveChanges();
                // the resource is not tracked: the line's tracking holds one position, in no zone
                var track = db.tracking.Add(new tracking { int_resource = line.id, int_resourcetype = (int)ResourceType.TIMEREPORT });
                db.SaveChanges();
                // The single position lies at longitude 20; the shape added for a has no
                // geography.
                db.gps.Add(new gps { int_resource = track.id, int_resourcetype = (int)ResourceType.TRACKING, time_timestamp = DateTime.Today.AddHours(12), dec_latitude = 59.05m, dec_longitude = 20m });
                db.SaveChanges();
            }

            var result = strategy.Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 298 }).Run();

            Assert.True(result.Changes);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var copies = db.TimeReport.Where(x => x.SplitReference == report.Id).ToList();
                // The expected copies equal the plain 60/40 share split, so the untracked report
                // is shared out by percentages alone.
                Assert.Equal(new[] { $"{a.Id} 5.00", $"{b.Id} 3.25" }, copies.OrderBy(x => x.WorkorderId)
                    .Select(x => $"{x.WorkorderId} {db.timereport_line.Single(l => l.int_timereport == x.Id).dec_quantity}"));
            }
        }

        [Fact]
        public void ATrackedReportGoesToTheTargetWhoseZoneHoldsItsPositionsAndTheTimeOutsideToOverhead()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>(); // the program's start, geography included
            int unit = new Random().Next(100000, int.MaxValue);
            Workorder source = Workorder.Create(1), a = Workorder.Create(1), b = Workorder.Create(1);
            var report = new TimeReport { Status = 1, Split = 0 };
            // The seed holds one tracked hour on the source, with targets at 50/50 and adjacent
            // zones.
            SeedTrackedReport("h033g", unit, source, a, b, report);

            var result = strategy.Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 298 }).Run();

            Assert.True(result.Changes);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var copies = db.TimeReport.Where(x => x.SplitReference == report.Id).ToList();
                // only a's zone holds positions: its zone time and the time outside (overhead) go to a, nothing to b
                Assert.Equal(new[] { $"{a.Id}: 1.00 1.00" }, copies.OrderBy(x => x.WorkorderId)
                    .Select(x => $"{x.WorkorderId}: {string.Join(" ", db.timereport_line.Where(l => l.int_timereport == x.Id).Select(l => l.dec_quantity).ToList())}"));
            }
        }

        [Fact]
        public void AnUntrackedLineBesideATrackedOneIsSharedOutAloneByTheOverheadShares()
        {
            var strategy = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>(); // the program's start, geography included
            int unit = new Random().Next(100000, int.MaxValue);
            Workorder source = Workorder.Create(1), a = Workorder.Create(1), b = Workorder.Create(1);
            var report = new TimeReport { Status = 1, Split = 0 };
            // The extra untracked line of 2 hours splits 50/50 into 1.00 for a and 1.00 for b on
            // quarter precision, beside the tracked line's two lines on a.
            SeedTrackedReport("h1mix", unit, source, a, b, report, 2);

            strategy.Create(new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 298 }).Run();

            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // the tracked line goes to a by its zone (zone time and overhead); the untracked 2 hours half to each
                var lines = db.TimeReport.Where(x => x.SplitReference == report.Id).Join(db.timereport_line, t => t.Id, l => l.int_timereport, (t, l) => new { t.WorkorderId, l.dec_quantity }).ToList();
                // Sorting by work order and quantity makes the four lines comparable in a fixed
                // order.
                Assert.Equal(new[] { $"{a.Id} 1.00", $"{a.Id} 1.00", $"{a.Id} 1.00", $"{b.Id} 1.00" },
                    lines.OrderBy(x => x.WorkorderId).ThenBy(x => x.dec_quantity).Select(x => $"{x.WorkorderId} {x.dec_quantity}"));
            }
        }

        /// <summary>A group of the source and two targets (50/50, zones side by side) and a report on the source holding
        /// one tracked hour (40 minutes in a's zone, then 20 on the road) and the untracked lines given.</summary>
        private static void SeedTrackedReport(string name, int unit, Workorder source, Workorder a, Workorder b, TimeReport report, params decimal[] untrackedQuantities)
        {
            // dec_trackingquantity 1 marks this line as tracked, beside any untracked lines added
            // below.
            var line = new timereport_line { dec_quantity = 1, dec_trackingquantity = 1, int_unit = unit, str_article_no = name };
            // Positions start at noon today.
            var start = DateTime.Today.AddHours(12);
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var property = db.object_property.FirstOrDefault(x => x.str_name == "article_unit") ?? db.object_property.Add(new object_property { str_name = "article_unit" });
                var split = db.TimeReportSplitting.Add(new EntityFramework.TimeReportSplitting { Name = name, Active = 1, OverheadSplitSetting = 1, SkipGeofencing = 0 });
                db.Workorder.AddRange(new[] { source, a, b });
                db.SaveChanges();
                db.object_value.Add(new object_value { int_property = property.id, int_no = unit, str_name = "tim", str_parameter = "type=hours&precision=0,25" });
                // Here a and b share 50/50.
                db.TimeReportSplittingLink.AddRange(new[] { (source, 0, 0), (a, 1, 50), (b, 1, 50) }.Select(x =>
                    new TimeReportSplittingLink { GroupId = split.Id, WorkorderId = x.Item1.Id, Type = x.Item2, PercentageShare = x.Item3 }));
                // Target a gets the square from longitude 18 to 18.1 and b the square from 19 to
                // 19.1, both at latitude 59 to 59.1 and typed WORKORDER. The rings run
                // counter-clockwise, the order SQL Server geography reads as the small area
                // inside.
                foreach (var (w, x) in new[] { (a, 18), (b, 19) })
                    db.GeoShapes.Add(new GeoShape { ResourceId = w.Id, ResourceType = (int)ResourceType.WORKORDER, Identifier = name, Created = DateTime.Now, Modified = DateTime.Now,
                        GeographyShape = DbGeography.FromText($"POLYGON (({x} 59, {x}.1 59, {x}.1 59.1, {x} 59.1, {x} 59))") });
                report.WorkorderId = source.Id;
                db.TimeReport.Add(report);
                db.SaveChanges();
                line.int_timereport = report.Id;
                db.timereport_line.Add(line);
                // Untracked lines get no tracking row.
                foreach (var quantity in untrackedQuantities)
                    db.timereport_line.Add(new timereport_line { int_timereport = report.Id, dec_quantity = quantity, int_unit = unit, str_article_no = name });
                db.SaveChanges();
                // The timereport_button value uses the same number as the article unit, and the
                // tracking row's int_button refers to it.
                var button = db.object_property.FirstOrDefault(x => x.str_name == "timereport_button") ?? db.object_property.Add(new object_property { str_name = "timereport_button" });
                db.SaveChanges();
                db.object_value.Add(new object_value { int_property = button.id, int_no = unit, str_name = "tid", str_parameter = "timehours" });
                var track = db.tracking.Add(new tracking { int_resource = line.id, int_resourcetype = (int)ResourceType.TIMEREPORT, int_button = unit });
                db.SaveChanges();
                // 40 minutes in a's zone, then 20 minutes on the road (in no zone)
                for (var m = 0; m <= 60; m += 10)
                    db.gps.Add(new gps { int_resource = track.id, int_resourcetype = (int)ResourceType.TRACKING, time_timestamp = start.AddMinutes(m), dec_latitude = 59.05m, dec_longitude = m <= 40 ? 18.05m : 20m });
                db.SaveChanges();
            }
        }

        [Fact]
        public void TheArticleLookupOfLinesGivesARepeatedArticleItsFirstLineAndSkipsALineWithoutArticle()
        {
            // A Guid suffix keeps the article unique, so only this test's lines match it.
            var article = "h029" + Guid.NewGuid().ToString("N");
            // Two lines share the article and the third has none.
            var lines = new[] { article, article, null }.Select(x => new timereport_line { dec_quantity = 1, str_article_no = x }).ToList();
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                db.timereport_line.AddRange(lines);
                db.SaveChanges();
            }

            // The repository is resolved from the container and given the saved line ids.
            var found = ProgramServices.Services.Value.GetRequiredService<ITimeReportSplittingRepository>().GetArticleForTimeReportLines(lines.Select(x => x.id).ToList());

            // Only one pair comes back: the repeated article mapped to the first line's id, with
            // the line without an article left out.
            Assert.Equal(new[] { (article, lines[0].id) }, found.Select(x => (x.Key, x.Value)));
        }
    }
}
