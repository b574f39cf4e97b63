/*
 * Integration tests that run each EDI job through the container's IExternalSyncStrategy, just as a
 * sync config would. The wholesaler's files are written into a fresh temp folder, and the
 * resulting rows are then read back with Entity Framework. Note imports are checked for customer
 * filtering, the move to the history folder, and the stored note and lines. Price imports are
 * checked for article prices, discounts and the supplier's price list.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ExternalSyncConfig = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.Edi.Tests
{
    /// <summary>The container's strategy picks the factory for the config, as the program's sync loop does; temporary
    /// folders hold the wholesaler's files and the DB stand-in takes the rows.</summary>
    public class EdiTests
    {
        /// <summary>
        /// Random company and supplier numbers keep each run's rows apart, because every assert
        /// queries the shared database by them.
        /// </summary>
        static readonly Random Rnd = new Random();

        static IExternalSyncStrategy Strategy()
        {
            return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>();
        }

        static string Folder()
        {
            // A GUID in the folder name gives each test its own folder, so files left by another
            // run are never picked up.
            var folder = Path.Combine(Path.GetTempPath(), "h071-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            return folder;
        }

        static string Note(string customer, string order) => "UNA:+.? 'UNB+UNOC:3+1:14+2:14+260301:1200+1'UNH+1+ORDRSP:D:96A:UN'BGM+231+1'DTM+137:20260301:102'\r\n"
            + "RFF+VN:" + order + "'RFF+CR:M1'NAD+BY+" + customer + "::9'NAD+SU+7300009::9++Ahlsell Sverige AB'CTA+OC+:Kalle'\r\n"
            + "LIN+1'PIA+5+X1:BP'PIA+5+A" + order + ":SA'IMD+F++:::Kabel'QTY+21:2:PCE'PRI+AAA:-12.50'"
            + "LIN+2'PIA+5+B" + order + ":SA'QTY+21:3:M'PRI+AAA:1,5'UNS+S'UNT+14+1'";

        [Fact]
        public void EdiNoteImportStoresTheNoteOfTheConfiguredCustomerAndSupplierAndMovesTheFile()
        {
            int company = Rnd.Next(100000, int.MaxValue), supplierNo = Rnd.Next(100000, int.MaxValue);
            var order = "O" + company;
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // The property row may already exist from earlier runs, so it is added only when
                // missing. The value row then links supplierNo to "Ahlsell Sverige", which the
                // note's "Ahlsell Sverige AB" starts with, as the supplier-name check requires.
                if (!db.object_property.Any(x => x.str_name == "article_supplier")) db.object_property.Add(new object_property { str_name = "article_supplier" });
                db.SaveChanges();
                db.object_value.Add(new object_value { int_property = db.object_property.First(x => x.str_name == "article_supplier").id, int_no = supplierNo, str_name = "Ahlsell Sverige" });
                db.SaveChanges();
            }
            var folder = Folder();
            // The C2 note belongs to another customer and must be skipped. The C1 note matches
            // Parameter1 "c1" because the customer check ignores case.
            File.WriteAllText(Path.Combine(folder, "other.edi"), Note("C2", order));
            File.WriteAllText(Path.Combine(folder, "note.edi"), Note("C1", order));
            // The test passes the customer in Parameter1, the folder in Parameter2 and the
            // supplier number as text in Parameter3.
            var config = new ExternalSyncConfig { ResourceType = 149, Company = company, Parameter1 = "c1", Parameter2 = folder, Parameter3 = supplierNo.ToString() };

            Assert.True(Strategy().Create(config).Run().Changes);

            // Only the imported note leaves the folder. The rejected note stays in place so it can
            // be retried on a later run.
            Assert.Equal(new[] { "other.edi" }, Directory.GetFiles(folder).Select(Path.GetFileName));
            Assert.Single(Directory.GetFiles(Path.Combine(folder, "history")));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var note = db.edinote.Single(x => x.int_company == company);
                // The order marking comes from RFF+CR and the date from DTM 137 in format 102. The
                // stored supplier name is the note's full NAD+SU name, not the shorter name
                // resolved from the database.
                Assert.Equal((order, supplierNo, "M1", "Ahlsell Sverige AB", new DateTime(2026, 3, 1)), (note.str_ordernumber, note.int_supplier.Value, note.str_ordermarking, note.str_suppliername, note.time_date.Value));
                var lines = db.edinote_line.Where(x => x.int_edinote == note.id).OrderBy(x => x.str_article_no).ToList()
                    .Select(x => (x.str_article_no, x.str_name, x.dec_quantity, x.dec_pricebuy, x.str_unit));
                // The article number comes from the SA-qualified PIA, not the BP one. -12.50 is
                // stored as 12.5 and "1,5" as 1.5. The line without IMD keeps a null name.
                Assert.Equal(new[] { ("A" + order, "Kabel", (decimal?)2, (decimal?)12.5m, "PCE"), ("B" + order, null, 3, 1.5m, "M") }, lines);
            }
            Directory.Delete(folder, true);
        }

        [Fact]
        public void OnninenNoteImportReadsTheFoldedCp1252NoteWithAllItsContactsAndLeavesAnotherCustomersNote()
        {
            int company = Rnd.Next(100000, int.MaxValue);
            var order = "N" + company;
            // This note has a line break right after NAD+BY+, two CTA contacts, RFF+ON instead of
            // RFF+CR, and an article name containing ö and a trailing space.
            string Onninen(string customer) => "UNA:+.? 'UNH+1+ORDRSP:D:96A:UN'BGM+231+1'DTM+137:20260302:102'RFF+VN:" + order + "'RFF+ON:M2'NAD+BY+\r\n"
                + customer + "::9'NAD+SU+7300001::9++Onninen AB'CTA+OC+:Anna'CTA+OC+:Bo'LIN+1'PIA+5+K" + order + ":SA'IMD+F++:::Kabelrör 'QTY+21:4:M'PRI+AAA:2.25'UNS+S'UNT+12+1'";
            var folder = Folder();
            // Both files are written in code page 1252, so reading "Kabelrör" back correctly
            // depends on the encoding used when the file is read.
            File.WriteAllText(Path.Combine(folder, "other.edi"), Onninen("C9"), System.Text.Encoding.GetEncoding(1252));
            File.WriteAllText(Path.Combine(folder, "note.edi"), Onninen("C1"), System.Text.Encoding.GetEncoding(1252));
            var config = new ExternalSyncConfig { ResourceType = 242, Company = company, Parameter1 = "c1", Parameter2 = folder };

            Assert.True(Strategy().Create(config).Run().Changes);

            Assert.Equal(new[] { "other.edi" }, Directory.GetFiles(folder).Select(Path.GetFileName));
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var note = db.edinote.Single(x => x.int_company == company);
                // The two contacts are joined as "Anna, Bo" into the reference. The order marking
                // comes from RFF+ON, and the trailing space of the name is trimmed.
                Assert.Equal((order, "M2", "Anna, Bo", "Onninen AB"), (note.str_ordernumber, note.str_ordermarking, note.str_reference, note.str_suppliername));
                var line = db.edinote_line.Single(x => x.int_edinote == note.id);
                Assert.Equal(("K" + order, "Kabelrör", (decimal?)4, (decimal?)2.25m, "M"), (line.str_article_no, line.str_name, line.dec_quantity, line.dec_pricebuy, line.str_unit));
            }
            Directory.Delete(folder, true);
        }

        [Fact]
        public void PriceImportStoresArticlesWithTheirDiscountAndTheSuppliersPriceList()
        {
            var company = Rnd.Next(100000, int.MaxValue);
            string no = Rnd.Next(10000000, 89999999).ToString(), supplier = "Ahlsell " + company, folder = Folder();
            // Builds an 81-character fixed-width row: article number, a 30-character name, a
            // 4-character discount code, unit, spaces, an 8-digit price with two implied decimals
            // (00020000 is 200.00), spaces and a trailing number.
            string Row(string artNo, string code, string price) => (artNo + "Kabel 3x1.5".PadRight(30) + code + "M  " + "      " + price + new string(' ', 8) + "7310000000001").PadRight(81);
            // The first line is a header that yields no article. The second row has code K99,
            // which the discount file does not list.
            File.WriteAllLines(Path.Combine(folder, "art.txt"), new[] { "header", Row(no, "K10 ", "00020000"), Row("9" + no.Substring(1), "K99 ", "00001050") });
            // Code K10 with 25: the asserts expect a gross price of 200.00 to give a buy price of
            // 150.00, that is 200 * (1 - 0.25).
            File.WriteAllLines(Path.Combine(folder, "disc.txt"), new[] { "K10          25 " });
            // The asserts show that Parameter3 is prefixed to the article numbers and Parameter4
            // becomes the supplier's object_value name.
            var config = new ExternalSyncConfig { ResourceType = 139, Company = company, Parameter1 = Path.Combine(folder, "art.txt"), Parameter2 = Path.Combine(folder, "disc.txt"),
                Parameter3 = "AH", Parameter4 = supplier, Parameter5 = "1" };

            Assert.True(Strategy().Create(config).Run().Changes);

            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var supplierNo = db.object_value.Single(x => x.str_name == supplier).int_no;
                var articles = db.article.Where(x => x.int_supplier == supplierNo).OrderBy(x => x.str_no).ToList().Select(x => (x.str_no, x.dec_price, x.dec_pricebuy));
                // The K99 article has no discount entry, so its buy price stays at the gross
                // 10.50, as DiscountCalculator returns the price unchanged for an unknown code.
                Assert.Equal(new[] { ("AH" + no, (decimal?)200m, (decimal?)150m), ("AH9" + no.Substring(1), 10.5m, 10.5m) }, articles);
                // The test expects the price list number to be 1000 plus the supplier number.
                var priceList = (1000 + supplierNo).ToString();
                Assert.Equal(supplier, db.imported_pricelist.Single(x => x.int_company == company && x.str_no == priceList).str_name);
                Assert.Equal(new decimal?[] { 200m, 10.5m }, db.imported_price.Where(x => x.int_company == company && x.str_pricelist == priceList).OrderBy(x => x.str_no).Select(x => x.dec_price));
            }
            Directory.Delete(folder, true);
        }

        [Fact]
        public void ElkedjanPriceImportReadsAnArticleFileWithWindowsLineEndings()
        {
            var company = Rnd.Next(100000, int.MaxValue);
            string no = Rnd.Next(10000000, 89999999).ToString(), supplier = "Elkedjan " + company, folder = Folder();
            var row = (no + "Kabel 3x1.5".PadRight(30) + "K10 " + "M  " + "      " + "00020000" + new string(' ', 8) + "7310000000001").PadRight(81);
            // The rows end in \r\n, and the expected article shows that the carriage return is not
            // read as part of the fixed-width row.
            File.WriteAllText(Path.Combine(folder, "art.txt"), "header\r\n" + row + "\r\n");
            File.WriteAllText(Path.Combine(folder, "disc.txt"), "K10          25 \r\n");
            var config = new ExternalSyncConfig { ResourceType = 314, Company = company, Parameter1 = Path.Combine(folder, "art.txt"), Parameter2 = Path.Combine(folder, "disc.txt"),
                Parameter3 = "EK", Parameter4 = supplier };

            Assert.True(Strategy().Create(config).Run().Changes);

            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var supplierNo = db.object_value.Single(x => x.str_name == supplier).int_no;
                Assert.Equal(new[] { ("EK" + no, (decimal?)200m, (decimal?)150m) }, db.article.Where(x => x.int_supplier == supplierNo).ToList().Select(x => (x.str_no, x.dec_price, x.dec_pricebuy)));
            }
            Directory.Delete(folder, true);
        }
    }
}
