/*
 * Downloads, unpacks, reads and deletes the files that an import works on, using WebClient,
 * System.IO.Compression and File. Extract first turns the target folder into a full path that ends
 * in a separator. It then unpacks each archive entry whose path contains the requested name, but
 * throws before writing any entry that resolves outside that folder.
 */
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public class DataportalFileManager : IFileManager
    {
        public void Download(string url, string fileName)
        {
            var webClient = new WebClient();
            var downloadUri = new Uri(url);

            webClient.DownloadFile(downloadUri, fileName);
        }

        public void Extract(string zip, string json, string targetFolder)
        {
            // A null or empty target folder means the current directory, resolved to a full path.
            var basePath = Path.GetFullPath(string.IsNullOrEmpty(targetFolder) ? "." : targetFolder);
            // The trailing separator keeps the prefix check honest: without it a base of
            // "/app/temp" would also accept "/app/temp2/x.json".
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                basePath += Path.DirectorySeparatorChar;
            }

            using (var archive = ZipFile.OpenRead(zip))
            {
                // This is a case-sensitive substring match on the full entry path, so "a.json"
                // also selects "sub/a.json" and "a.json.bak".
                var files = archive.Entries.Where(e => e.FullName.Contains(json));

                foreach (var entry in files)
                {
                    var destinationPath = Path.GetFullPath(Path.Combine(basePath, entry.FullName));
                    // Example: with base "/app/temp/", the entry "../x.json" resolves to
                    // "/app/x.json", fails this prefix test and nothing from that entry is
                    // written.
                    if (!destinationPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                    {
                        throw new IOException($"Archive entry '{entry.FullName}' is outside the target folder.");
                    }

                    Directory.CreateDirectory(Path.GetDirectoryName(destinationPath));
                    // ExtractToFile without the overwrite flag throws an IOException if the
                    // destination file already exists.
                    entry.ExtractToFile(destinationPath);
                }
            }
        }

        public void Delete(string path)
        {
            File.Delete(path);
        }

        public string Read(string path)
        {
            return File.ReadAllText(path);
        }
    }
}
