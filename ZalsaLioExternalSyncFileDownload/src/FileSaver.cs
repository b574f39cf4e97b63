/*
 * Stores a downloaded file in the configured target folder and, for a .zip name, extracts its
 * entries there with the configured password. ResolveInside checks each stored or extracted path
 * against that folder and throws if it falls outside.
 */
using System;
using System.IO;
using Ionic.Zip;

namespace ZalsaLio.ExternalSync.FileDownload
{
    public class FileSaver
    {
        private readonly FileDownloadConfig _config;

        public FileSaver(FileDownloadConfig config)
        {
            _config = config;
        }

        public void SaveFile(string fileName, byte[] fileData)
        {
            Directory.CreateDirectory(_config.TargetPath);
            var basePath = Path.GetFullPath(_config.TargetPath);
            // The name is URL-unescaped before resolving, so "a%20b.txt" is stored as "a b.txt".
            File.WriteAllBytes(ResolveInside(basePath, Uri.UnescapeDataString(fileName)), fileData);

            // Only a lowercase ".zip" extension matches this comparison.
            if (Path.GetExtension(fileName) != ".zip")
            {
                return;
            }

            using (var archive = ZipFile.Read(new MemoryStream(fileData)))
            {
                archive.Password = _config.ZipArchivePassword;

                foreach (var entry in archive)
                {
                    // Used only as a check: an entry that resolves outside the folder throws
                    // before it is extracted, and entries already extracted stay in place.
                    ResolveInside(basePath, entry.FileName);
                    entry.Extract(_config.TargetPath, ExtractExistingFileAction.OverwriteSilently);
                }
            }
        }

        private static string ResolveInside(string baseFullPath, string relativePath)
        {
            var fullPath = Path.GetFullPath(Path.Combine(baseFullPath, relativePath));
            // The trailing separator stops a sibling such as C:\data2 from matching the base
            // C:\data.
            var prefix = baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString())
                ? baseFullPath
                : baseFullPath + Path.DirectorySeparatorChar;

            if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidDataException("Path '" + relativePath + "' is outside the target folder.");
            }

            return fullPath;
        }
    }
}
