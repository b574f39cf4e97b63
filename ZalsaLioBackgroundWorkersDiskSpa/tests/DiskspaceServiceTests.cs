/*
 * Checks the daily disk-space sync against the shared database and a temporary folder. The service
 * sums the file sizes under the configured base path, stores the total and stamps the update
 * setting. A second sync on the same day must leave the total alone. Once the update is due again,
 * a missing base path must throw.
 */
using System;
using System.IO;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.MetaSetting;

namespace ZalsaLio.BackgroundWorkers.DiskSpace.Tests
{
    public class DiskspaceServiceTests
    {
        /// <summary>
        /// Built once for the class on the test database's connection string; it reads and writes
        /// meta_setting through the repository.
        /// </summary>
        static readonly DiskspaceService Service = new DiskspaceService(new MetaSettingRepository(new SystemOptions { DatabaseConnectionString = Db.Dsn }), NullLogger<DiskspaceService>.Instance);

        /// <summary>
        /// Deletes before inserting, so each property has exactly one row.
        /// </summary>
        static void Set(string property, string value, DateTime modified)
        {
            Db.Scalar("delete from meta_setting where str_property = @p0", property);
            Db.Insert("meta_setting", "str_property, str_value, time_modified", property, value, modified);
        }

        static string Read(string property) => (string)Db.Scalar("select str_value from meta_setting where str_property = @p0", property);

        // One test: the settings it changes are shared by every run.
        [Fact]
        public void FilesUnderTheBasePathAreSummedOnceADayAndAMissingFolderThrows()
        {
            var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "sub"));
            // A random size for the top file, so a total left by another run cannot match by
            // chance.
            var n = Db.Random.Next(1, 1000);
            File.WriteAllBytes(Path.Combine(dir, "a"), new byte[n]);
            File.WriteAllBytes(Path.Combine(dir, "sub", "b"), new byte[4]);
            Set("filemanagerbasepath", dir, DateTime.Now);
            // The empty value dated two days back is what the test relies on to make the first
            // sync due.
            Set("filemanager_lastupdated", "", DateTime.Now.AddDays(-2));

            Service.Sync();

            // Subfolders count too: with n = 10 the stored total is "14".
            Assert.Equal((n + 4).ToString(), Read("filemanager_diskspace"));
            Assert.StartsWith(DateTime.Now.ToString("yyyy-MM-dd"), Read("filemanager_lastupdated"));

            // The new 5-byte file is not counted, because this sync falls on the same day as the
            // last one.
            File.WriteAllBytes(Path.Combine(dir, "c"), new byte[5]);
            Service.Sync();
            Assert.Equal((n + 4).ToString(), Read("filemanager_diskspace"));

            // Both settings are reset, so the sync is due again and now finds no folder.
            Set("filemanagerbasepath", dir + "-gone", DateTime.Now);
            Set("filemanager_lastupdated", "", DateTime.Now.AddDays(-2));
            Assert.Throws<FileManagerPathMissingException>(() => Service.Sync());
            // Only reached when every assert has passed.
            Directory.Delete(dir, true);
        }
    }
}
