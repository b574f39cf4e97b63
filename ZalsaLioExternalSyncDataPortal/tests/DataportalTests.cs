/*
 * Runs the zone imports end to end: GeoJSON as resource type 296 and KML/KMZ as 297. Each test
 * seeds a work order whose str_customtext29 lists zone names and whose str_customtext30 holds a
 * unique tag, and a LocalServer serves the file. The import then runs through the container's
 * strategy, and the stored geography is read back as WKT with plain ADO.NET. The tests cover plain
 * and zipped files, a second run that changes the stored point, leftover temp files, and the error
 * raised for a file without features.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Text;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.DataPortal.Tests
{
    /// <summary>The zone imports as the program runs them (the container's strategy picks the factory; its geofencing
    /// service stores the zones as geography in the database stand-in) from a LocalServer; a work order named by
    /// str_customtext30 lists the zones it takes in str_customtext29 (object_property workorder_zone).</summary>
    public class DataportalTests
    {
        static object Sql(string sql, params object[] args)
        {
            using (var c = new SqlConnection(ProgramServices.Dsn))
            {
                c.Open();
                var cmd = new SqlCommand(sql, c);
                for (var i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                var r = cmd.ExecuteScalar();
                return r is DBNull ? null : r;
            }
        }

        /// <summary>
        /// Adds the workorder_zone property (pointing at workorder.str_customtext29) only if it is
        /// missing, then inserts a work order with the zone list and a 10-character tag. The id
        /// comes back from scope_identity as an object and is passed on unchanged as the
        /// int_resource parameter.
        /// </summary>
        static (string tag, object workorder) Workorder(string zones)
        {
            Sql("if not exists (select 1 from object_property where str_name = 'workorder_zone') insert into object_property (str_name, str_table, str_field) values ('workorder_zone', 'workorder', 'str_customtext29')");
            var tag = "Z" + Guid.NewGuid().ToString("N").Substring(0, 10);
            return (tag, Sql("insert into workorder (int_status, str_customtext29, str_customtext30) values (1, @p0, @p1); select scope_identity()", zones, tag));
        }

        /// <summary>
        /// Each call resolves the strategy and creates a new sync for the config, as the program's
        /// sync loop does.
        /// </summary>
        static IExternalSyncResult Run(ExternalSyncConfig config) => ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();

        /// <summary>
        /// The StreamWriter is disposed first so its text is flushed. leaveOpen keeps ms usable
        /// after the archive's dispose writes the zip's closing records, so ToArray returns a
        /// complete archive.
        /// </summary>
        static byte[] Zip(string entry, string text)
        {
            var ms = new MemoryStream();
            using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
            using (var w = new StreamWriter(zip.CreateEntry(entry).Open())) w.Write(text);
            return ms.ToArray();
        }

        /// <summary>
        /// One feature with property zone "Z1" and a closed triangle starting at longitude x; for x
        /// = 18 the stored ring is (18 59, 18.1 59, 18.1 59.1, 18 59). Doubled braces in the
        /// interpolated part emit single braces.
        /// </summary>
        static string Zones(double x) => "{\"type\":\"FeatureCollection\",\"features\":[{\"type\":\"Feature\",\"properties\":{\"zone\":\"Z1\"},\"geometry\":{\"type\":\"Polygon\",\"coordinates\":[[["
            + $"{x},59],[{x + 0.1},59],[{x + 0.1},59.1],[{x},59]]]}}}}]}}";

        [Fact]
        public void GeoJsonImportStoresTheZoneOfEachWorkorderNamingItPlainOrZippedAndAnEmptyFileIsAnError()
        {
            // The temp directory must exist so the check for leftover files after the zipped run
            // can list it.
            Directory.CreateDirectory("temp");
            // Z9 is not in the file; only Z1 is checked.
            var (tag, workorder) = Workorder("Z1, Z9");
            var body = Encoding.UTF8.GetBytes(Zones(18));
            // The handler reads the captured body variable on each request, so assigning body
            // later changes what the next run downloads.
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, body)))
            {
                // Parameter4 is the feature property that names a zone, and Parameter5 is the
                // object property. Parameter8 is the download URL, and Parameter9/10 pick the work
                // orders by column and value. Parameter1 carries the tag, which is also the prefix
                // checked for leftover temp files.
                var config = new ExternalSyncConfig { ResourceType = 296, Status = 1, Parameter1 = tag, Parameter4 = "zone", Parameter5 = "workorder_zone", Parameter8 = api.Url + "zones", Parameter9 = "str_customtext30", Parameter10 = tag };
                Assert.True(Run(config).Changes);
                Assert.Equal("POLYGON ((18 59, 18.1 59, 18.1 59.1, 18 59))", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Z1'", workorder));

                // The zip entry is named after the tag and holds the triangle moved to longitude
                // 17; reading back 17 shows the zipped file was unpacked and used.
                body = Zip(tag + ".json", Zones(17));
                Assert.True(Run(config).Changes);
                Assert.Equal("POLYGON ((17 59, 17.1 59, 17.1 59.1, 17 59))", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Z1'", workorder));
                // No file starting with the tag may be left in temp after the zipped run.
                Assert.Empty(Directory.GetFiles("temp", tag + "*"));

                body = Encoding.UTF8.GetBytes("{\"type\":\"FeatureCollection\",\"features\":[]}");
                // A collection with no features makes the run throw instead of reporting no
                // changes.
                Assert.Throws<NoGeoShapesFoundException>(() => Run(config));
            }
        }

        [Fact]
        public void KmlAndKmzImportStoreThePlacemarksOfEachWorkorderByName()
        {
            // Unlike the GeoJSON test, the zone list here has no space after the comma.
            var (tag, workorder) = Workorder("Gate,Yard");
            // Gate is a Point and Yard a Polygon; Parameter4 "name" identifies each by its
            // Placemark name.
            const string Kml = "<kml xmlns=\"http://www.opengis.net/kml/2.2\"><Document><Placemark><name>Gate</name><Point><coordinates>18.05,59.05,0</coordinates></Point></Placemark>"
                + "<Placemark><name>Yard</name><Polygon><outerBoundaryIs><LinearRing><coordinates>18,59,0 18.1,59,0 18.1,59.1,0 18,59,0</coordinates></LinearRing></outerBoundaryIs></Polygon></Placemark></Document></kml>";
            var body = Encoding.UTF8.GetBytes(Kml);
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, body)))
            {
                // Parameter2 gives the file kind (kml here, kmz below) and Parameter7 the download
                // URL.
                var config = new ExternalSyncConfig { ResourceType = 297, Status = 1, Parameter1 = tag, Parameter2 = "kml", Parameter4 = "name", Parameter5 = "workorder_zone", Parameter7 = api.Url + "zones.kml", Parameter9 = "str_customtext30", Parameter10 = tag };
                Assert.True(Run(config).Changes);
                Assert.Equal("POINT (18.05 59.05)", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Gate'", workorder));

                // The KMZ is a zip whose doc.kml has Gate moved to 18.06 59.06, so a changed point
                // proves the second run read the zipped file.
                body = Zip("doc.kml", Kml.Replace("18.05,59.05", "18.06,59.06"));
                config.Parameter2 = "kmz";
                Assert.True(Run(config).Changes);
                Assert.Equal("POINT (18.06 59.06)", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Gate'", workorder));
                Assert.Equal("POLYGON ((18 59, 18.1 59, 18.1 59.1, 18 59))", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Yard'", workorder));
                // Neither the downloaded archive nor the extracted doc.kml may remain in the
                // working directory.
                Assert.False(File.Exists(tag + ".kmz.zip") || File.Exists("doc.kml"));
            }
        }

        [Fact]
        public void AKmzHoldingIconsBesideItsKmlIsImportedAgainOnTheNextRun()
        {
            var (tag, workorder) = Workorder("Gate");
            // The archive holds doc.kml plus a second entry under images/.
            var ms = new MemoryStream();
            using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
            {
                using (var w = new StreamWriter(zip.CreateEntry("doc.kml").Open()))
                    w.Write("<kml xmlns=\"http://www.opengis.net/kml/2.2\"><Document><Placemark><name>Gate</name><Point><coordinates>18.05,59.05,0</coordinates></Point></Placemark></Document></kml>");
                using (var w = new StreamWriter(zip.CreateEntry("images/icon-1.png").Open())) w.Write("png");
            }
            // Each request gets the same archive bytes, so both runs download identical content.
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, ms.ToArray())))
            {
                var config = new ExternalSyncConfig { ResourceType = 297, Status = 1, Parameter1 = tag, Parameter2 = "kmz", Parameter4 = "name", Parameter5 = "workorder_zone", Parameter7 = api.Url + "zones.kmz", Parameter9 = "str_customtext30", Parameter10 = tag };
                Assert.True(Run(config).Changes);
                // The second run over the same archive must also succeed and report changes.
                Assert.True(Run(config).Changes);
                Assert.Equal("POINT (18.05 59.05)", Sql("select geo_shape.STAsText() from geoshape where int_resource = @p0 and str_identifier = 'Gate'", workorder));
            }
        }
    }
}
