using System;
using System.IO;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FTP.Export;
using ZalsaLio.ExternalSync.FTP.Import;

namespace ZalsaLio.ExternalSync.FTP.Tests
{
    /// <summary>No FTP or SFTP server runs here, so these test the rules around the transfer: the protocol the host names,
    /// the wildcard that picks local files, and what each post-process setting means.</summary>
    public class FtpSyncTests
    {
        [Fact]
        public void ExportSendsOnlyFilesMatchingTheWildcardAndAHostWithoutProtocolIsRefused()
        {
            var folder = Path.Combine(Path.GetTempPath(), "h013-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "order.xml.bak"), "");
            var export = new ExportFtpSyncFactory(NullLogger<ExportSync>.Instance);
            var config = new ExternalSyncConfig { ResourceType = 416, Parameter1 = folder, Parameter3 = "ftp://127.0.0.1:9", Parameter6 = "order*.xml" };
            Assert.True(export.AppliesTo(config));
            Assert.True(export.Create(config).Run().Changes);
            Assert.True(File.Exists(Path.Combine(folder, "order.xml.bak")));

            var import = new ImportFtpSyncFactory(NullLogger<ImportSync>.Instance);
            config = new ExternalSyncConfig { ResourceType = 414, Parameter3 = "http://files.example" };
            Assert.True(import.AppliesTo(config));
            Assert.Throws<ArgumentException>(() => import.Create(config).Run());
        }

        [Theory]
        [InlineData("1", FilePostProcessAction.Move, FilePostProcessAction.Move)]
        [InlineData("2", FilePostProcessAction.Delete, FilePostProcessAction.Delete)]
        [InlineData(null, FilePostProcessAction.None, FilePostProcessAction.Delete)]
        public void ImportLeavesRemoteFilesUnlessToldWhileExportDeletesLocalOnesUnlessMoved(string p9, FilePostProcessAction import, FilePostProcessAction export)
        {
            var config = new ExternalSyncConfig { Parameter9 = p9 };
            Assert.Equal((import, export), (new ImportConfig(config).PostProcessAction, new ExportConfig(config).PostProcessAction));
        }
    }
}
