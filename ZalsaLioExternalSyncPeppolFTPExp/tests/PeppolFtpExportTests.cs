using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.PeppolFTP.Export;

namespace ZalsaLio.ExternalSync.PeppolFTP.Tests
{
    /// <summary>The client always dials port 22 of the host setting: the upload goes to the test command's SFTP stand-in on
    /// MELRORO_TEST_FILE_HOST (user melroro, its folder under MELRORO_TEST_FILES); the rules around the transfer are the
    /// settings it needs, the empty folder, a failed upload and the Sent name.</summary>
    public class PeppolFtpExportTests
    {
        /// <summary>
        /// A settings stub: only GetProperties works, and it ignores the prefix and returns every
        /// stored value.
        /// </summary>
        class Settings : IMetaSettingRepository
        {
            public Dictionary<string, string> Values = new Dictionary<string, string>();
            public IMetaSettingDtoResult GetProperty(string property) => throw new NotSupportedException();
            public IEnumerable<IMetaSettingDtoResult> GetProperties(string prefix) => Values.Select(x => new Setting { Property = x.Key, Value = x.Value });
            public IMetaSettingDtoResult Save(IMetaSettingDto dto) => throw new NotSupportedException();
        }
        class Setting : IMetaSettingDtoResult { public string Property { get; set; } public string Value { get; set; } public DateTime Modified { get; } }

        [Fact]
        public void ExportUploadsEachFileToTheFolderOfTheSettingsAndMovesItToSent()
        {
            // Each run gets its own local source folder and remote target folder.
            var folder = Path.Combine(Path.GetTempPath(), "h040-" + Guid.NewGuid());
            var to = "peppol" + Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(folder);
            Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", to));
            File.WriteAllText(Path.Combine(folder, "p1.xml"), "<Invoice>1</Invoice>");
            File.WriteAllText(Path.Combine(folder, "p2.xml"), "<Invoice>2</Invoice>");
            var settings = new Settings();
            // Every key is "system_peppol_ftp_" followed by the setting name.
            foreach (var (name, value) in new[] { ("host", Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST")), ("username", "melroro"), ("password", "melroro"), ("tofolder", to) })
                settings.Values["system_peppol_ftp_" + name] = value;

            // Type 420, with Parameter1 as the local folder to export.
            Assert.True(new PeppolFtpExportSyncFactory(NullLogger<PeppolFtpExportSync>.Instance, settings).Create(new ExternalSyncConfig { ResourceType = 420, Parameter1 = folder }).Run().Changes);
            Assert.Equal("<Invoice>2</Invoice>", File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", to, "p2.xml")));
            Assert.Empty(Directory.GetFiles(folder));
            // Both files end up in Sent with a suffix after the base name, matching "p?_*.xml".
            Assert.Equal(2, Directory.GetFiles(Path.Combine(folder, "Sent"), "p?_*.xml").Length);
        }

        [Fact]
        public void ExportNeedsAllFourSettingsSkipsAnEmptyFolderAndLeavesTheFileWhenTheUploadFails()
        {
            var folder = Path.Combine(Path.GetTempPath(), "h040-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            var settings = new Settings();
            var factory = new PeppolFtpExportSyncFactory(NullLogger<PeppolFtpExportSync>.Instance, settings);
            var config = new ExternalSyncConfig { ResourceType = 420, Parameter1 = folder };
            // AppliesTo depends on the type alone and already holds before any setting exists.
            Assert.True(factory.AppliesTo(config));

            foreach (var name in new[] { "host", "username", "password" })
                settings.Values["system_peppol_ftp_" + name] = name == "host" ? "127.0.0.1" : "x";
            // Without tofolder, Create throws InvalidDataException naming the missing key.
            Assert.Contains("system_peppol_ftp_tofolder", Assert.Throws<InvalidDataException>(() => factory.Create(config)).Message);
            settings.Values["system_peppol_ftp_tofolder"] = "in";

            // An empty folder gives a run with no changes.
            Assert.False(factory.Create(config).Run().Changes);
            File.WriteAllText(Path.Combine(folder, "a.b.xml"), "<Invoice/>");
            Assert.ThrowsAny<Exception>(() => factory.Create(config).Run());
            Assert.True(File.Exists(Path.Combine(folder, "a.b.xml")));

            // The suffix is the time as yyyyMMddHHmmss, placed before the last extension only, so
            // "a.b.xml" keeps "a.b" whole.
            Assert.Equal(Path.Combine(folder, "Sent", "a.b_20240609181616.xml"),
                new PeppolFtpExportConfig(config, settings).GetSentFilePath(Path.Combine(folder, "a.b.xml"), new DateTime(2024, 6, 9, 18, 16, 16)));
        }
    }
}
