/*
 * Builds the program's service container from an encrypted ini file and checks the options and
 * services it resolves. It also binds options through the system configuration provider when no
 * meta settings exist. The first test needs the MELRORO_TEST_SQL variable and writes melroro.ini
 * into the test's base directory, replacing any file already there. The second test feeds the
 * provider from a source that also acts as its configuration service.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.Services.ExternalSyncConfig;
using ZalsaLio.Core.Services.SystemConfiguration;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Encryption;
using ZalsaLio.InvokeSync;

namespace ZalsaLio.Container.Tests
{
    public class StartupTests
    {
        [Fact]
        public void TheProgramsContainerResolvesItsJobsWithOptionsFromIniAndMetaSetting()
        {
            var dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL");
            var ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "melroro.ini");
            // The plaintext is two lines, the connection string and 1, encrypted as one string and
            // written with Encoding.Default.
            File.WriteAllText(ini, new IniFileEncryption().Encrypt(dsn + Environment.NewLine + "1"), Encoding.Default);

            var services = Startup.Create("test").Services;

            var options = services.GetRequiredService<ISystemOptions>();
            Assert.Equal(dsn, options.DatabaseConnectionString);
            Assert.Equal(1, options.Group);
            Assert.Equal("1", options.SystemId);
            Assert.StartsWith("http://127.0.0.1", options.ApiCentral);
            Assert.NotNull(services.GetRequiredService<IExternalSyncStrategy>());
            Assert.NotNull(services.GetRequiredService<IBackgroundWorkerStartup>());
            Assert.NotNull(services.GetRequiredService<IExternalSyncConfigService>());
            Assert.NotNull(services.GetRequiredService<IHttpInvokeSyncFactory>());
        }

        [Fact]
        public void MetaSettingsThatAreAbsentLeaveTheOptionsUnsetInsteadOfStoppingTheStart()
        {
            // The builder calls Build on Source, which returns a SystemConfigurationProvider that
            // reads its settings from that same Source.
            var configuration = new ConfigurationBuilder().Add(new Source()).Build();

            var options = new SystemOptions();
            configuration.GetSection("Options").Bind(options);

            // With no meta settings, the project segment options keep their zero and false values,
            // and binding does not throw.
            Assert.Equal((0, 0, false), (options.ProjectSegmentsOptions.ProjectFormat0Length, options.ProjectSegmentsOptions.ProjectFormat1Length, options.ProjectSegmentsOptions.ProjectFormatWithoutDash));
            Assert.Equal("https://central.example/", options.ApiCentral);
            Assert.Null(options.SystemSalesmanId);
        }

        private class Source : IConfigurationSource, ISystemConfigurationService
        {
            public IConfigurationProvider Build(IConfigurationBuilder builder) => new SystemConfigurationProvider(this);
            public IEnumerable<IMetaSettingModelResult> GetAllMetaSettings() => new IMetaSettingModelResult[0];
            public string GetSystemHash() => "";
            public int? GetSystemSalesman() => null;
        }
    }
}
