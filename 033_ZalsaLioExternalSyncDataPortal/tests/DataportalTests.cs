using System.Collections.Generic;
using System.IO;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Services.Geofencing;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal;

namespace ZalsaLio.ExternalSync.DataPortal.Tests
{
    /// <summary>The geofencing service stores shapes as SQL Server geography, which EF can't write without SQL Server's native
    /// spatial library, so a recording service stands in for it; the GeoJSON comes from a LocalServer at Parameter8.</summary>
    public class DataportalTests
    {
        class Geofencing : IGeofencingService
        {
            public List<string> Calls = new List<string>();
            public void AddGeoShapes(IGeoShapeModel m) => Calls.Add(string.Join(";", m.GeoShapes.Select(s => s.GeoShapeIdentifier + "=" + s.GeoShapeAsWkt))
                + $" {string.Join("|", m.MappingFields)} {m.IdentityColumnName}={m.IdentityValue} {m.SourceUrl}");
            public void DeleteGeoShape(IGeoShapeModel model) { }
            public void ReSync() => Calls.Add("resync");
        }

        const string Zone = "{\"type\":\"FeatureCollection\",\"features\":[{\"type\":\"Feature\",\"properties\":{\"zone\":\"Z1\"},\"geometry\":{\"type\":\"Polygon\",\"coordinates\":[[[18,59],[18.1,59],[18.1,59.1],[18,59]]]}}]}";

        [Fact]
        public void ImportDownloadsTheGeoJsonAndStoresEachFeatureByItsIdentityAttributeAndAnEmptyFileIsAnError()
        {
            Directory.CreateDirectory("temp");
            var body = Zone;
            var geofencing = new Geofencing();
            var factory = new ImportDataportalFactory(geofencing, NullLogger<ImportDataportalSync>.Instance);
            using (var api = new LocalServer(c => LocalServer.Reply(c, 200, body)))
            {
                var config = new ExternalSyncConfig { ResourceType = 296, Status = 2, Parameter1 = "h033", Parameter4 = "zone", Parameter5 = "workorder_zone, project_zone", Parameter8 = api.Url + "zones.json", Parameter9 = "str_customtext30", Parameter10 = "DP" };
                Assert.True(factory.AppliesTo(config));
                Assert.True(factory.Create(config).Run().Changes);
                Assert.Equal(new[] { "resync", $"Z1=POLYGON ((18 59, 18.1 59, 18.1 59.1, 18 59)) workorder_zone|project_zone str_customtext30=DP {config.Parameter8}" }, geofencing.Calls);
                Assert.False(File.Exists("temp/h033.json"));

                body = "{\"type\":\"FeatureCollection\",\"features\":[]}";
                config.Status = 1;
                Assert.Throws<NoGeoShapesFoundException>(() => factory.Create(config).Run());
                Assert.Equal(2, geofencing.Calls.Count);
            }
        }
    }
}
