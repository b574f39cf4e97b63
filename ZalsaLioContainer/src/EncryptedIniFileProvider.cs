/*
 * Adds a configuration source that reads an encrypted ini file from the base directory, decrypts
 * it and exposes its first two lines as the database connection string and the group under
 * Options.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Configuration;
using ZalsaLio.Core.Types.DecryptedString;

namespace ZalsaLio.Container
{
    public class EncryptedIniFileProvider : ConfigurationProvider
    {
        public override void Load()
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "melroro.ini");
            // With no file the provider adds no keys, and earlier sources keep their values.
            if (!File.Exists(file)) return;
            // The decrypted text must hold at least two lines; with fewer, the indexing below
            // throws.
            string[] result = Regex.Split(new IniFileString(File.ReadAllText(file, Encoding.Default)).DecryptedValue, Environment.NewLine);
            Data.Add("Options:DatabaseConnectionString", result[0].Trim());
            Data.Add("Options:Group", result[1].Trim());
        }
    }

    public class EncryptedIniFileSource : IConfigurationSource
    {
        public IConfigurationProvider Build(IConfigurationBuilder builder)
        {
            return new EncryptedIniFileProvider();
        }
    }

    public static class EncryptedIniFileConfigurationExtensions
    {
        public static IConfigurationBuilder AddEncryptedIniFile(this IConfigurationBuilder configuration)
        {
            configuration
                .Add(new EncryptedIniFileSource());
            return configuration;
        }
    }
}
