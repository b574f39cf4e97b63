/*
 * Runs the FTP and SFTP export and import jobs against a file server whose folders the test can
 * also reach on local disk. Each test writes its input files directly, runs a job that the export
 * or import factory builds from an ExternalSyncConfig, and then checks both sides through the file
 * system. Every test uses fresh GUID-named folders, so runs never see each other's files. The last
 * tests check the wildcard filter, the refusal of an http host, and how the post-process setting
 * maps to an action in each direction.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.FTP.Export;
using ZalsaLio.ExternalSync.FTP.Import;

namespace ZalsaLio.ExternalSync.FTP.Tests
{
    /// <summary>The transfers against the test command's FTP and SFTP stand-ins (user melroro on MELRORO_TEST_FILE_HOST, its
    /// folder under MELRORO_TEST_FILES), and the rules around them: the protocol the host names, the wildcard that picks
    /// local files, and what each post-process setting means.</summary>
    public class FtpSyncTests
    {
        /// <summary>
        /// Runs once over FTP and once over SFTP, and the same folder and file checks must hold for
        /// both.
        /// </summary>
        [Theory]
        [InlineData("ftp")]
        [InlineData("sftp")]
        public void ExportUploadsTheMatchingFilesAndImportFetchesOneBackMovingItOnTheServer(string protocol)
        {
            var local = Path.Combine(Path.GetTempPath(), "h013-" + Guid.NewGuid());
            var folder = protocol + Guid.NewGuid().ToString("N");
            // The server's folder for the test account, read straight from disk to check uploads
            // and moves.
            var remote = Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", folder);
            Directory.CreateDirectory(local);
            // The done subfolder exists before the import moves a file into it.
            Directory.CreateDirectory(Path.Combine(remote, "done"));
            // a.xml and b.xml match *.xml but c.txt doesn't; each file holds its own name, so its
            // content shows where it came from.
            foreach (var name in new[] { "a.xml", "b.xml", "c.txt" }) File.WriteAllText(Path.Combine(local, name), "<" + name + "/>");
            var host = protocol + "://" + Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST");
            // Parameter9 is unset, so export takes its default post-process action, Delete, as the
            // last test shows.
            var config = new ExternalSyncConfig { ResourceType = 416, Parameter1 = local, Parameter2 = folder, Parameter3 = host, Parameter4 = "melroro", Parameter5 = "melroro", Parameter6 = "*.xml" };
            new ExportFtpSyncFactory(NullLogger<ExportSync>.Instance).Create(config).Run();
            Assert.Equal("<b.xml/>", File.ReadAllText(Path.Combine(remote, "b.xml")));
            // Only c.txt remains: both uploaded files were deleted locally and the non-matching
            // one was left alone.
            Assert.Equal(new[] { Path.Combine(local, "c.txt") }, Directory.GetFiles(local));

            // Only a.xml matches *a.xml, and Parameter9 "1" means Move to the folder in
            // Parameter10; the local in folder is never created here, so the import makes it.
            config = new ExternalSyncConfig { ResourceType = 414, Parameter1 = folder, Parameter2 = Path.Combine(local, "in"), Parameter3 = host, Parameter4 = "melroro", Parameter5 = "melroro",
                Parameter6 = "*a.xml", Parameter9 = "1", Parameter10 = folder + "/done" };
            new ImportFtpSyncFactory(NullLogger<ImportSync>.Instance).Create(config).Run();
            Assert.Equal("<a.xml/>", File.ReadAllText(Path.Combine(local, "in", "a.xml")));
            // a.xml was moved on the server into done and is the only file there, while b.xml
            // didn't match and stays where the export put it.
            Assert.Equal(new[] { "a.xml" }, Directory.GetFiles(Path.Combine(remote, "done")).Select(Path.GetFileName));
            Assert.True(File.Exists(Path.Combine(remote, "b.xml")));
        }

        [Fact]
        public void SftpExportWithMoveMovesTheUploadedLocalFileToThePostProcessFolder()
        {
            var local = Path.Combine(Path.GetTempPath(), "h013-" + Guid.NewGuid());
            var folder = "sftp" + Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", folder, "done"));
            Directory.CreateDirectory(local);
            File.WriteAllText(Path.Combine(local, "a.xml"), "<a/>");
            // Parameter9 "1" selects Move for export too, with the remote done folder as the
            // target.
            var config = new ExternalSyncConfig { ResourceType = 416, Parameter1 = local, Parameter2 = folder, Parameter3 = "sftp://" + Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST"),
                Parameter4 = "melroro", Parameter5 = "melroro", Parameter6 = "*.xml", Parameter9 = "1", Parameter10 = folder + "/done" };
            new ExportFtpSyncFactory(NullLogger<ExportSync>.Instance).Create(config).Run();
            // The local file is gone, and its content sits in the done folder on the server side.
            Assert.Empty(Directory.GetFiles(local));
            Assert.Equal("<a/>", File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", folder, "done", "a.xml")));
        }

        [Fact]
        public void SftpImportMatchesTheWildcardAgainstTheFileNameAsFtpDoes()
        {
            var local = Path.Combine(Path.GetTempPath(), "h013-" + Guid.NewGuid());
            var folder = "sftp" + Guid.NewGuid().ToString("N");
            var remote = Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", folder);
            Directory.CreateDirectory(remote);
            foreach (var name in new[] { "a1.xml", "b.xml" }) File.WriteAllText(Path.Combine(remote, name), "<" + name + "/>");
            var config = new ExternalSyncConfig { ResourceType = 414, Parameter1 = folder, Parameter2 = local, Parameter3 = "sftp://" + Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST"),
                Parameter4 = "melroro", Parameter5 = "melroro", Parameter6 = "a*.xml" };
            new ImportFtpSyncFactory(NullLogger<ImportSync>.Instance).Create(config).Run();
            // Of a1.xml and b.xml only a1.xml arrives, so the pattern was applied to the bare file
            // name; the local folder wasn't made beforehand, so the import created it.
            Assert.Equal(new[] { "a1.xml" }, Directory.GetFiles(local).Select(Path.GetFileName));
        }

        [Fact]
        public void ExportSendsOnlyFilesMatchingTheWildcardAndAHostWithoutProtocolIsRefused()
        {
            var folder = Path.Combine(Path.GetTempPath(), "h013-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            // order.xml.bak doesn't match order*.xml, because the pattern must cover the whole
            // name.
            File.WriteAllText(Path.Combine(folder, "order.xml.bak"), "");
            var export = new ExportFtpSyncFactory(NullLogger<ExportSync>.Instance);
            var config = new ExternalSyncConfig { ResourceType = 416, Parameter1 = folder, Parameter3 = "ftp://127.0.0.1:9", Parameter6 = "order*.xml" };
            Assert.True(export.AppliesTo(config));
            // Run completes and reports Changes while no local file matches.
            Assert.True(export.Create(config).Run().Changes);
            // The unsent file is left in place, not deleted.
            Assert.True(File.Exists(Path.Combine(folder, "order.xml.bak")));

            var import = new ImportFtpSyncFactory(NullLogger<ImportSync>.Instance);
            config = new ExternalSyncConfig { ResourceType = 414, Parameter3 = "http://files.example" };
            Assert.True(import.AppliesTo(config));
            // The lambda covers both Create and Run, so the ArgumentException for the http host
            // may come from either one.
            Assert.Throws<ArgumentException>(() => import.Create(config).Run());
        }

        /// <summary>
        /// Parameter9 "1" and "2" mean Move and Delete in both directions; when it is unset, import
        /// leaves remote files alone while export deletes local ones.
        /// </summary>
        [Theory]
        [InlineData("1", FilePostProcessAction.Move, FilePostProcessAction.Move)]
        [InlineData("2", FilePostProcessAction.Delete, FilePostProcessAction.Delete)]
        [InlineData(null, FilePostProcessAction.None, FilePostProcessAction.Delete)]
        public void ImportLeavesRemoteFilesUnlessToldWhileExportDeletesLocalOnesUnlessMoved(string p9, FilePostProcessAction import, FilePostProcessAction export)
        {
            var config = new ExternalSyncConfig { Parameter9 = p9 };
            // Compared as a tuple, so one assert covers both directions.
            Assert.Equal((import, export), (new ImportConfig(config).PostProcessAction, new ExportConfig(config).PostProcessAction));
        }
    }
}
