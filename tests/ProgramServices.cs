using System;
using System.IO;
using System.Text;
using ZalsaLio.Container;
using ZalsaLio.Core.Types.Encryption;

namespace Melroro.Tests
{
    /// <summary>
    /// The program's container as the tests use it: melroro.ini beside the tests names the database
    /// (MELRORO_TEST_SQL) and group 1, and Startup builds the services once, on first use.
    /// </summary>
    internal static class ProgramServices
    {
        public static readonly string Dsn = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL") ?? throw new Exception("MELRORO_TEST_SQL is not set");
        public static readonly Lazy<IServiceProvider> Services = new Lazy<IServiceProvider>(() =>
        {
            ZalsaLio.EntityFramework.SqlServerTypes.SqlProviderServicesUtility.SetSqlServerTypesAssemblyName(AppDomain.CurrentDomain.BaseDirectory); // as the program's start does
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "melroro.ini"), new IniFileEncryption().Encrypt(Dsn + Environment.NewLine + "1"), Encoding.Default);
            return Startup.Create("test").Services;
        });
    }
}
