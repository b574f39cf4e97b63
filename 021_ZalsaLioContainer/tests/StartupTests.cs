using System;
using System.IO;
using System.Text;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.Services.ExternalSyncConfig;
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
    }
}
