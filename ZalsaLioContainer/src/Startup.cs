/*
 * Builds the generic host that wires configuration, Serilog logging and an Autofac container, and
 * exposes its service provider. Create fixes the working directory, then CreateHost runs the
 * configuration callbacks, registers services, swaps in Autofac and adds scanned and explicit
 * components. The host is built but not started, so only Services is used.
 */
using Autofac;
using Autofac.Extensions.DependencyInjection;
using System.IO;
using System.IO.Abstractions;
using System.Net.Http;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using ZalsaLio.Core.Infrastructure.CentralMail;
using ZalsaLio.Core.SharedKernel;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Services;
using ZalsaLio.Infrastructure.CentralMail;
using System;
using Serilog;
using Serilog.Events;

namespace ZalsaLio.Container
{
    public class Startup
    {
        private readonly string _version;

        public IServiceProvider Services { get; private set; }

        private Startup(string version)
        {
            _version = version;
        }

        public static Startup Create(string version)
        {
            // Configuration uses the current directory as its base path, so this makes
            // appsettings.json resolve next to the binaries whatever directory the process started
            // in.
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            Startup startup = new Startup(version);
            IHost host = startup.CreateHost();
            startup.Services = host.Services;

            return startup;
        }

        private IHost CreateHost()
        {
            return new HostBuilder().ConfigureAppConfiguration(this.Configuration)
                .ConfigureServices(this.ConfigureServices)
                .UseServiceProviderFactory<ContainerBuilder>((IServiceProviderFactory<ContainerBuilder>)new AutofacServiceProviderFactory())
                .UseSerilog(new Action<HostBuilderContext, LoggerConfiguration>((ctx, config) => ConfigureSerilog(ctx, config, _version)))
                .ConfigureContainer<ContainerBuilder>(new Action<ContainerBuilder>(this.ConfigureContainer))
                .Build();
        }

        /// <summary>
        /// Binds its own SystemOptions from the Options section because this callback gets
        /// configuration, not the container; Group, SystemId and SystemName come from the encrypted
        /// ini and database sources and can be null or empty.
        /// </summary>
        private static void ConfigureSerilog(HostBuilderContext hostingContext, LoggerConfiguration loggerConfiguration, string version)
        {
            loggerConfiguration.ReadFrom.Configuration(hostingContext.Configuration);

            SystemOptions options = new SystemOptions();
            hostingContext.Configuration.GetSection("Options").Bind(options);

            loggerConfiguration.WriteToSeqIfConfigured(hostingContext.Configuration);

            loggerConfiguration.Enrich.WithProperty("Version", version);
            loggerConfiguration.Enrich.WithMachineName();
            loggerConfiguration.Enrich.FromLogContext();
            loggerConfiguration.Enrich.WithProperty("Group", options.Group);
            loggerConfiguration.Enrich.WithProperty("SystemId", options.SystemId);
            loggerConfiguration.Enrich.WithProperty("SystemName", options.SystemName);
        }

        private void Configuration(IConfigurationBuilder builder)
        {
            // Order matters: later sources override earlier keys, AddSystemConfiguration reads the
            // connection string from the two sources before it, and the secrets file comes last so
            // its values win.
            builder.SetBasePath(Directory.GetCurrentDirectory())
                .AddJsonFile("appsettings.json", optional: false, reloadOnChange: true)
                .AddEncryptedIniFile()
                .AddSystemConfiguration()
                .AddSecretsFile();
        }

        private void ConfigureServices(HostBuilderContext hostingContext, IServiceCollection services)
        {
            services.AddLogging(log => log.AddSerilog());
            services.AddOptions();
            services.Configure<SystemOptions>(options => hostingContext.Configuration.GetSection("Options").Bind(options));
            services.AddScoped<IFileSystem, FileSystem>();
            services.AddMemoryCache();
            services.AddHttpClient();
        }

        private void ConfigureContainer(ContainerBuilder builder)
        {
            builder.Register<HttpClient>(c => c.Resolve<IHttpClientFactory>().CreateClient()).As<HttpClient>();
            // Each class in the found assemblies is registered under all its interfaces; the two
            // explicit registrations below come later, so Autofac resolves them as the default for
            // ISystemOptions and ICentralMailRepository.
            builder.RegisterAssemblyTypes(AssemblyFinder.FindAssemblies())
                .AsImplementedInterfaces();
            builder
                .Register<SystemOptions>(
                    ctx => ctx.Resolve<IOptions<SystemOptions>>().Value)
                .As<ISystemOptions>();
            // The repository gets the central API base URL, which falls back to a fixed URL when
            // the database has no api_central row, plus CentralSecret.Value.
            builder.Register<CentralMailRepository>(
                ctx => new CentralMailRepository(ctx.Resolve<IOptions<SystemOptions>>().Value.ApiCentral, CentralSecret.Value))
                .As<ICentralMailRepository>();
        }
    }
}
