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
    // The speed-limit database is another server with its own stored procedure, so its place is
    // taken below the lookup; the gps rows are the stand-in's.
    public class SpeedLimitTests : ISpeedLimitApi, ISpeedLimitService, ISystemConfigurationService, IMetaSettingModelResult
    {
        readonly List<ICoordinateDto> _looked = new List<ICoordinateDto>();
        IMetaSettingModelResult _setting;
        readonly ManualResetEventSlim _processed = new ManualResetEventSlim();
        string _active;

        public Task<IEnumerable<ISpeedLimitDtoResult>> GetSpeedLimitAsync(IMetaSettingModelResult metaSetting, IEnumerable<ICoordinateDto> coordinates)
        {
            _looked.AddRange(coordinates);
            return Task.FromResult(coordinates.Select(c => (ISpeedLimitDtoResult)new SpeedLimitDtoResult(c.Id, (int)(c.Id % 100) + 1)));
        }

        public Task ProcessCoordinatesAsync(IMetaSettingModelResult connectionString, int chunkSize)
        {
            _setting = chunkSize == 1000 ? connectionString : null;
            _processed.Set();
            return Task.CompletedTask;
        }

        public IEnumerable<IMetaSettingModelResult> GetAllMetaSettings() => new IMetaSettingModelResult[] { new Setting("system_isa_active", _active), this };
        public string GetSystemHash() => null;
        public int? GetSystemSalesman() => null;
        public string Property => "system_isa_connectionstring";
        public string Value => "isa";

        class Setting : IMetaSettingModelResult
        {
            public Setting(string property, string value) { Property = property; Value = value; }
            public string Property { get; }
            public string Value { get; }
        }

        [Fact]
        public async Task GpsPointsWithoutASpeedLimitGetTheOneLookedUpForTheirCoordinate()
        {
            long Add(decimal lat, decimal lon) => (long)Db.Insert("gps", "dec_latitude, dec_longitude", lat, lon);
            var point = Add(59.12345m, 18.54321m);
            var zero = Add(0m, 18m);

            await new SpeedLimitService(this, new SystemOptions { DatabaseConnectionString = Db.Dsn }).ProcessCoordinatesAsync(this, 1000);

            var looked = _looked.Single(c => c.Id == point);
            Assert.Equal((59.12345m, 18.54321m), (looked.Latitude, looked.Longitude));
            Assert.DoesNotContain(_looked, c => c.Id == zero);
            Assert.Equal((int)(point % 100) + 1, Db.Scalar("select int_speedlimit from gps where id = @p0", point));
            Assert.Null(Db.Scalar("select int_speedlimit from gps where id = @p0", zero));
        }

        [Theory]
        [InlineData("1", true)]
        [InlineData("0", false)]
        public void TheWorkerRunsOnlyWhenTheIsaSettingIsOn(string active, bool runs)
        {
            _active = active;

            new SpeedLimitWorker(this, NullLogger<SpeedLimitWorker>.Instance, this).Start();

            Assert.Equal(runs, _processed.Wait(runs ? 5000 : 300));
            Assert.Equal(runs ? this : null, _setting);
        }
    }
}
