using Microsoft.Extensions.Configuration;
using Serilog;
using Serilog.Events;

namespace ZalsaLio.Container
{
    /// <summary>
    /// Optional Seq log sink, config bound from an appsettings SECRETS file
    /// ("Seq": { "ServerUrl", "ApiKey" }). The sink is added only when both values
    /// are present, so machines without a secrets file simply skip it.
    /// </summary>
    public static class SeqLogging
    {
        public const string SecretsFileName = "appsettings.secrets.json";

        public static IConfigurationBuilder AddSecretsFile(this IConfigurationBuilder builder)
        {
            // Optional: a missing file adds no keys. It is not reloaded, so changes need a
            // restart.
            return builder.AddJsonFile(SecretsFileName, optional: true, reloadOnChange: false);
        }

        public static bool TryGetSettings(IConfiguration configuration, out string serverUrl, out string apiKey)
        {
            serverUrl = configuration["Seq:ServerUrl"];
            apiKey = configuration["Seq:ApiKey"];
            // Both values are required; whitespace-only counts as missing.
            return !string.IsNullOrWhiteSpace(serverUrl) && !string.IsNullOrWhiteSpace(apiKey);
        }

        public static LoggerConfiguration WriteToSeqIfConfigured(this LoggerConfiguration loggerConfiguration, IConfiguration configuration)
        {
            if (TryGetSettings(configuration, out string serverUrl, out string apiKey))
            {
                // By the sink's parameter order: minimum level Verbose, batches of 1000 events,
                // event bodies capped at 256 × 1024 = 262144 bytes, and at most 100000 queued
                // events.
                loggerConfiguration.WriteTo.Seq(serverUrl, LogEventLevel.Verbose, 1000, null, apiKey, null, null, 256L * 1024,
                    null, null, null, 100000, null);
            }

            return loggerConfiguration;
        }
    }
}
