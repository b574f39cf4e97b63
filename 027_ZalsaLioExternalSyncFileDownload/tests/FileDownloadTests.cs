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
        static readonly string Target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        // Serves a zip of the given entries (password "pw") and runs the sync for a config of its type.
        static void Download(string file, params string[] entries)
        {
            var zip = new MemoryStream();
            using (var z = new ZipFile { Password = "pw" })
            {
                foreach (var e in entries) z.AddEntry(e, "text of " + e);
                z.Save(zip);
            }
            using (var server = new LocalServer(c => LocalServer.Reply(c, 200, zip.ToArray())))
            {
                var config = new ExternalSyncConfig { ResourceType = 353, Parameter1 = Target, Parameter2 = server.Url + file, Parameter3 = "pw" };
                var factory = new FileDownloadFactory();
                Assert.True(factory.AppliesTo(config));
                factory.Create(config).Run();
            }
        }

        [Fact]
        public void AZipIsSavedUnderItsNameAndItsEntriesExtractedIntoTheTargetFolder()
        {
            Download("my%20files.zip", "a.txt", "sub/b.txt");

            Assert.True(File.Exists(Path.Combine(Target, "my files.zip")));
            Assert.Equal("text of sub/b.txt", File.ReadAllText(Path.Combine(Target, "sub", "b.txt")));
        }

        [Fact]
        public void AnEntryLeadingOutOfTheTargetFolderIsRefused()
        {
            Assert.Throws<InvalidDataException>(() => Download("evil.zip", "../evil.txt"));
            Assert.False(File.Exists(Path.Combine(Target, "..", "evil.txt")));
        }
    }
}
