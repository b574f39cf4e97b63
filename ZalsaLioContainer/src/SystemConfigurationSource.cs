/*
 * Lets the database supply configuration by building a provider over a repository that gets
 * options bound from the sources added before it.
 */
using Microsoft.Extensions.Configuration;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SystemConfiguration;
using ZalsaLio.Services.SystemConfiguration;

namespace ZalsaLio.Container
{
    public class SystemConfigurationSource : IConfigurationSource
    {
        private readonly ISystemOptions _options;

        public SystemConfigurationSource(ISystemOptions options)
        {
            _options = options;
        }

        public IConfigurationProvider Build(IConfigurationBuilder builder)
        {
            return new SystemConfigurationProvider(new SystemConfigurationService(new SystemConfigurationRepository(_options)));
        }
    }

    public static class SystemConfigurationExtensions
    {
        public static IConfigurationBuilder AddSystemConfiguration(this IConfigurationBuilder builder)
        {
            // Builds the sources added so far, so this call must come after the ones that supply
            // the database connection string; the options are fixed here, and later sources never
            // reach the repository.
            IConfigurationRoot configuration = builder.Build();

            SystemOptions options = new SystemOptions();
            configuration.GetSection("Options").Bind(options);
            builder.Add(new SystemConfigurationSource(options));
            return builder;
        }
    }
}
