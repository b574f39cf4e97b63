/*
 * Checks the speed-limit lookup for GPS rows and the worker's on/off switch. The test class itself
 * serves as the speed-limit service, the configuration service and the connection-string setting.
 * As configuration it returns the active flag from _active plus itself, and its value points at
 * the isa database. As the service it records the setting it was handed and signals _processed.
 * The lookup test seeds two nested limit boxes and checks four points, while the worker test
 * checks only whether the service was called, and with what.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.BackgroundWorkers.SpeedLimit.Api;
using ZalsaLio.BackgroundWorkers.SpeedLimit.Service;
using ZalsaLio.Core.Services.SystemConfiguration;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Tests
{
    // The speed-limit database is the ISA stand-in database "isa" beside the test database (stubs/SqlServer/isa.sql):
    // its procedure get_speed_limit_at_coordinate answers from the limit boxes a test gives it.
    public class SpeedLimitTests : ISpeedLimitService, ISystemConfigurationService, IMetaSettingModelResult
    {
        IMetaSettingModelResult _setting;
        readonly ManualResetEventSlim _processed = new ManualResetEventSlim();
        string _active;

        public Task ProcessCoordinatesAsync(IMetaSettingModelResult connectionString, int chunkSize)
        {
            // Only a call with chunk size 1000 keeps the setting, so any other chunk size shows up
            // as null in the worker test.
            _setting = chunkSize == 1000 ? connectionString : null;
            _processed.Set();
            return Task.CompletedTask;
        }

        public IEnumerable<IMetaSettingModelResult> GetAllMetaSettings() => new IMetaSettingModelResult[] { new Setting("system_isa_active", _active), this };
        public string GetSystemHash() => null;
        public int? GetSystemSalesman() => null;
        public string Property => "system_isa_connectionstring";
        public string Value => Db.Dsn.Replace("melroro_test", "isa");

        class Setting : IMetaSettingModelResult
        {
            public Setting(string property, string value) { Property = property; Value = value; }
            public string Property { get; }
            public string Value { get; }
        }

        [Fact]
        public async Task GpsPointsWithoutASpeedLimitGetTheOneLookedUpForTheirCoordinate()
        {
            using (var isa = new System.Data.SqlClient.SqlConnection(Value))
            {
                isa.Open();
                new System.Data.SqlClient.SqlCommand("delete from speed_limit; insert into speed_limit (dec_latitude_min, dec_latitude_max, dec_longitude_min, dec_longitude_max, int_speed_limit) "
                    + "values (59, 60, 18, 19, 70), (59.1, 59.2, 18.5, 18.6, 30)", isa).ExecuteNonQuery();
            }
            long Add(decimal lat, decimal lon) => (long)Db.Insert("gps", "dec_latitude, dec_longitude", lat, lon);
            // This point lies inside both boxes, and the expected 30 is the inner box's limit
            // rather than the outer box's 70.
            var town = Add(59.12345m, 18.54321m);
            var road = Add(59.5m, 18.1m);
            // sea lies outside every box and expects 0, while zero has latitude 0 and expects its
            // speed limit to stay null.
            var sea = Add(57m, 10m);
            var zero = Add(0m, 18m);

            await new SpeedLimitService(new SpeedLimitApi(NullLogger<SpeedLimitApi>.Instance), new SystemOptions { DatabaseConnectionString = Db.Dsn }).ProcessCoordinatesAsync(this, 1000);

            Assert.Equal(new object[] { 30, 70, 0, null }, new[] { town, road, sea, zero }.Select(x => Db.Scalar("select int_speedlimit from gps where id = @p0", x)));
        }

        [Theory]
        [InlineData("1", true)]
        [InlineData("0", false)]
        public void TheWorkerRunsOnlyWhenTheIsaSettingIsOn(string active, bool runs)
        {
            _active = active;

            // xUnit creates a new class instance for each case, so _processed starts unset every
            // time.
            new SpeedLimitWorker(this, NullLogger<SpeedLimitWorker>.Instance, this).Start();

            // For the off case, the 300 ms wait only shows that no run began within that window.
            Assert.Equal(runs, _processed.Wait(runs ? 5000 : 300));
            Assert.Equal(runs ? this : null, _setting);
        }
    }
}
