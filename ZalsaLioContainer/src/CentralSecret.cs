/*
 * Supplies the shared secret for central API calls and writes it into request headers, leaving the
 * header out when the secret is null or empty.
 */
using System;
using System.Net;
using Microsoft.Extensions.Configuration;

namespace ZalsaLio.Container
{
    /// <summary>
    /// Shared secret passed to the central API as the X-Melroro-Secret header.
    /// Read once per process from appsettings.secrets.json (key: Central:SharedSecret).
    /// </summary>
    public static class CentralSecret
    {
        public const string ConfigurationKey = "Central:SharedSecret";
        public const string HeaderName = "X-Melroro-Secret";

        /// <summary>
        /// Lazy runs Read on the first access to Value, and later accesses return that same string
        /// even if the file changes.
        /// </summary>
        private static readonly Lazy<string> _value = new Lazy<string>(Read);

        public static string Value => _value.Value;

        public static void AddTo(WebHeaderCollection headers, string secret)
        {
            if (!string.IsNullOrEmpty(secret))
            {
                headers[HeaderName] = secret;
            }
        }

        public static void AddTo(WebHeaderCollection headers)
        {
            AddTo(headers, Value);
        }

        private static string Read()
        {
            // Reads only the secrets file in the base directory, separately from the host
            // configuration; a missing key or file yields an empty string, so the parameterless
            // AddTo adds no header.
            IConfiguration config = new ConfigurationBuilder()
                .SetBasePath(AppDomain.CurrentDomain.BaseDirectory)
                .AddSecretsFile()
                .Build();

            return config[ConfigurationKey] ?? "";
        }
    }
}
