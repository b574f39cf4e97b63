/*
 * Runs the file download sync end to end against a local HTTP server or an FTP test host and
 * checks what lands in the target folder. Download builds a password-protected zip in memory and
 * serves its bytes. It then runs the sync that FileDownloadFactory creates for a config whose
 * Parameter1 is the target folder, Parameter2 the URL and Parameter3 the zip password. All tests
 * write into the one shared Target folder.
 */
using System;
using System.IO;
using Ionic.Zip;
using Melroro.Tests;
using Xunit;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FileDownload.Tests
{
    public class FileDownloadTests
    {
        /// <summary>
        /// Static, so it is created once for the class and every test writes into the same folder;
        /// nothing here deletes it afterwards.
        /// </summary>
        static readonly string Target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        // Serves a zip of the given entries (password "pw") and runs the sync for a config of its type.
        static void Download(string file, params string[] entries)
        {
            var zip = new MemoryStream();
            using (var z = new ZipFile { Password = "pw" })
            {
                // Each entry's text is "text of " plus its own name, so an extracted file can be
                // checked against its path, e.g. sub/b.txt holds "text of sub/b.txt".
                foreach (var e in entries) z.AddEntry(e, "text of " + e);
                z.Save(zip);
            }
            // The handler answers every request with status 200 and the same zip bytes, whatever
            // path is asked for.
            using (var server = new LocalServer(c => LocalServer.Reply(c, 200, zip.ToArray())))
            {
                var config = new ExternalSyncConfig { ResourceType = 353, Parameter1 = Target, Parameter2 = server.Url + file, Parameter3 = "pw" };
                var factory = new FileDownloadFactory();
                // AppliesTo is asserted before Create, so a config the factory would not pick
                // fails here rather than inside Create.
                Assert.True(factory.AppliesTo(config));
                factory.Create(config).Run();
            }
        }

        [Fact]
        public void AZipIsSavedUnderItsNameAndItsEntriesExtractedIntoTheTargetFolder()
        {
            // The URL carries "%20", and the saved file is expected under the decoded name "my
            // files.zip".
            Download("my%20files.zip", "a.txt", "sub/b.txt");

            Assert.True(File.Exists(Path.Combine(Target, "my files.zip")));
            Assert.Equal("text of sub/b.txt", File.ReadAllText(Path.Combine(Target, "sub", "b.txt")));
        }

        /// <summary>Over the test command's FTP stand-in: a URL ending in / names a folder, whose files are fetched one by one.</summary>
        [Fact]
        public void AnFtpFolderIsDownloadedFileByFile()
        {
            var folder = "dl" + Guid.NewGuid().ToString("N");
            // MELRORO_TEST_FILES is a local folder that the test expects to appear on the FTP host
            // under the melroro user, so files written here become remote files.
            var remote = Path.Combine(Environment.GetEnvironmentVariable("MELRORO_TEST_FILES")!, "melroro", folder);
            Directory.CreateDirectory(remote);
            File.WriteAllText(Path.Combine(remote, "a.txt"), "A");
            File.WriteAllText(Path.Combine(remote, "b.txt"), "B");
            // No Parameter3 is set, and the trailing slash marks the URL as a folder.
            var config = new ExternalSyncConfig { ResourceType = 353, Parameter1 = Target, Parameter2 = $"ftp://melroro:melroro@{Environment.GetEnvironmentVariable("MELRORO_TEST_FILE_HOST")}/{folder}/" };
            new FileDownloadFactory().Create(config).Run();
            Assert.Equal("A", File.ReadAllText(Path.Combine(Target, "a.txt")));
            Assert.Equal("B", File.ReadAllText(Path.Combine(Target, "b.txt")));
        }

        [Fact]
        public void AnEntryLeadingOutOfTheTargetFolderIsRefused()
        {
            Assert.Throws<InvalidDataException>(() => Download("evil.zip", "../evil.txt"));
            // Checks that nothing was written above Target before the exception was thrown.
            Assert.False(File.Exists(Path.Combine(Target, "..", "evil.txt")));
        }
    }
}
